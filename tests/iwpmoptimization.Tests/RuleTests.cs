/*
 * Unit tests pin down the rules the optimization jobs depend on: parsing and round-tripping of
 * tab-separated job lines, choosing a job type from a file extension, stepping of Lagrange
 * multipliers, clamping of decisions and costs to link limits, and which links the hydro preparer
 * prices. The class is in the "iwpm jobs" collection, so xUnit runs it serially with other classes
 * in that collection. This matters because the scenario test changes the process-wide current
 * directory.
 */
using System;
using System.IO;
using System.Reflection;
using ASquared;
using Melvorix.Modsim.ModsimIO;
using Melvorix.Modsim.ModsimModel;
using Xunit;

namespace iwpm.optimization.Tests
{
    /// <summary>The rules the jobs rest on.</summary>
    [Collection("iwpm jobs")]
    public class RuleTests
    {
        [Fact]
        public void ScenarioLines_ParseWithOptionalFieldsAndRoundTrip()
        {
            string dir = Data.NewDir();
            // With no imports file, the parsed field is the empty string. The model copy is named
            // "gcl_" plus the scenario name and placed in the output directory.
            HydroScenario plain = HydroScenario.FromString(Data.HscenLine("A", 2.5, dir, null));
            Assert.Equal("", plain.ScenarioImportsFile);
            Assert.Equal(dir + "gcl_A.xy", plain.ModelFilePath);
            HydroScenario imported = HydroScenario.FromString(Data.HscenLine("B", 1, dir, Data.Dir + "gcl_import.txt"));
            Assert.Equal(imported.ToString(), HydroScenario.FromString(imported.ToString()).ToString());
            Assert.Equal(plain.ToString(), HydroScenario.FromString(plain.ToString()).ToString());
            // A line with too few fields returns null rather than throwing.
            Assert.Null(HydroScenario.FromString("A\t1\t0.001\t20\t" + Data.Xy));
            // A line with a trailing extra field is rejected the same way.
            Assert.Null(HydroScenario.FromString(Data.HscenLine("C", 1, dir, "x") + "\textra"));
            // An empty output directory writes the copy in the current folder.
            string current = Environment.CurrentDirectory;
            // The current directory is process-wide, so finally restores it even if an assertion
            // fails; otherwise later tests would resolve relative paths against the temporary
            // folder.
            try
            {
                Environment.CurrentDirectory = dir;
                Assert.Equal("gcl_D.xy", HydroScenario.FromString(Data.HscenLine("D", 1, "", null)).ModelFilePath);
                Assert.True(File.Exists(dir + "gcl_D.xy"));
            }
            finally { Environment.CurrentDirectory = current; }

            string tdg = "in.xy\tout.xy\tw.csv\td.csv\t[100,110]\t5\t1\t1\t0.01\t30\tscen.txt";
            Assert.Equal(tdg, GrandCouleeTDG.FromString(tdg).ToString());
            // The eleventh field is optional. Ten fields parse, and ToString writes an empty
            // eleventh field.
            Assert.Equal("", GrandCouleeTDG.FromString("in.xy\tout.xy\tw.csv\td.csv\t[100,110]\t5\t1\t1\t0.01\t30").ToString().Split('\t')[10]);
            Assert.Null(GrandCouleeTDG.FromString("in.xy\tout.xy\tw.csv\td.csv\t[100,110]\t5\t1\t1\t0.01"));
            // A non-numeric value in a numeric field gives null.
            Assert.Null(GrandCouleeTDG.FromString("in.xy\tout.xy\tw.csv\td.csv\t[100,110]\t5\tmany\t1\t0.01\t30"));

            string bus = "N\tin.xy\tout.xy\tl.txt\tr.txt\t1\t500";
            Assert.Equal(bus, GrandCouleeTestBus.FromString(bus).ToString());
            Assert.Null(GrandCouleeTestBus.FromString("N\tin.xy\tout.xy\tl.txt\tr.txt\t1"));
            string wind = "N\tin.xy\tout.xy\tp.txt\t1\t500\t1.5";
            Assert.Equal(wind, GrandCouleeTestBusWind.FromString(wind).ToString());
            Assert.Null(GrandCouleeTestBusWind.FromString("N\tin.xy\tout.xy\tp.txt\t1\t500\tx"));

            // Conversion from a string is implicit. On output the double space between 1 and 2
            // collapses to one, so only the second ToString matches the given text.
            LagrangianHydroInputs inputs = "A|B\nC\n2\n1  2\n3";
            Assert.Equal("A|B\nC\n2\n1 2\n3", ((LagrangianHydroInputs)inputs.ToString()).ToString());
            // Assert.Throws needs the exact type Exception, not a subclass. A blank line in the
            // fourth position is rejected.
            Assert.Throws<Exception>(() => { LagrangianHydroInputs bad = "A\nC\n2\n\n3"; });
        }

        [Fact]
        public void Extension_SelectsTheOption_CaseSensitively()
        {
            // getOption is private static and is reached by reflection, so renaming it makes
            // GetMethod return null and the test fail at run time.
            MethodInfo getOption = typeof(Tester).GetMethod("getOption", BindingFlags.NonPublic | BindingFlags.Static);
            Func<string, TestOption> option = f => (TestOption)getOption.Invoke(null, new object[] { f });
            Assert.Equal(TestOption.HydroScenario, option("a/b.hscen"));
            Assert.Equal(TestOption.GrandCouleeTDG, option("b.gctdg"));
            Assert.Equal(TestOption.GrandCouleeTestBus, option("b.gc2bus"));
            Assert.Equal(TestOption.GrandCouleeTestBusWind, option("b.gcwind"));
            // The extension match is case-sensitive, so ".HSCEN" is Undefined.
            Assert.Equal(TestOption.Undefined, option("b.HSCEN"));
            Assert.Equal(TestOption.Undefined, option("b.txt"));
        }

        [Fact]
        public void Multipliers_ResetOnANewStep_StepByTheUnitConstraint_AndConverge()
        {
            LagrangeMultiplierMatrix mu = new LagrangeMultiplierMatrix(2);
            Matrix big = new Matrix(new[] { 0.3, 0.4 }), small = new Matrix(new[] { 0.003, 0.004 });

            // The first update sets every multiplier to 1 and reports no convergence.
            Assert.False(mu.Update(5, big));
            Assert.Equal(new[] { 1.0, 1.0 }, mu.To1DArray());
            Assert.False(mu.Update(6, big));
            // Each value grows by twice its constraint: 1 + 2 × 0.3 = 1.6 and 1 + 2 × 0.4 = 1.8.
            Assert.Equal(1.6, mu[0], 9);
            Assert.Equal(1.8, mu[1], 9);
            // Constraints a hundred times smaller count as converged, leave the multipliers
            // unchanged, and set Alpha to 1/1.1.
            Assert.True(mu.Update(7, small));
            Assert.Equal(1.8, mu[1], 9);
            Assert.Equal(1 / 1.1, mu.Alpha, 9);
            // Step 0 resets the multipliers to 1 and the iteration count to 0.
            Assert.False(mu.Update(0, big));
            Assert.Equal(new[] { 1.0, 1.0 }, mu.To1DArray());
            Assert.Equal(0, mu.Iteration);
        }

        [Fact]
        public void DecisionsAndCosts_AreClampedToTheLinkLimits()
        {
            Model model = new Model();
            XYFileReader.Read(model, Data.Xy);
            // With ScaleFactor 100, decision 1.237 becomes flow 123, truncated from 123.7.
            model.ScaleFactor = 100;
            OptiFunctionBase f = new OptiFunctionBase(model);
            f.Initialize();
            Link release = model.FindLink("GCL_PwrRel"), spill = model.FindLink("GCL_Spill"), pump = model.FindLink("GCL_BNK");

            double[] costs = new double[model.Links_All.Length];
            // Link numbers are 1-based, hence the minus one. Costs clamp to ±999999999, and 3.5
            // becomes 4.
            costs[release.number - 1] = 2e12;
            costs[spill.number - 1] = -2e12;
            costs[pump.number - 1] = 3.5;
            f.costs = costs;
            Assert.Equal(new[] { 999999999L, -999999999L, 4L }, new[] { release.mlInfo.cost, spill.mlInfo.cost, pump.mlInfo.cost });

            double[] decisions = new double[model.Links_All.Length];
            decisions[release.number - 1] = 1e6;
            decisions[spill.number - 1] = 1.237;
            decisions[pump.number - 1] = -3;
            f.decisions = decisions;
            // The release clamps to 80000, and the negative pump decision clamps to 0.
            Assert.Equal(new[] { 80000L, 123L, 0L }, new[] { release.mlInfo.flow, spill.mlInfo.flow, pump.mlInfo.flow });
            // Setting decisions to null leaves the existing flows unchanged.
            f.decisions = null;
            Assert.Equal(123L, spill.mlInfo.flow);
        }

        [Fact]
        public void HydroPreparer_GivesTheCostOnlyToZeroCostUnitLinks()
        {
            Model model = new Model();
            XYFileReader.Read(model, Data.Xy);
            HydropowerTarget gen = model.hydro.GetHydroTarget("GCL_GenTarget"), pump = model.hydro.GetHydroTarget("BNK_PumpTarget");

            // gen is listed twice. GCL_PwrRel gets 777, while GCL_BNK keeps its existing nonzero
            // cost of 2.
            new HydroPreparer(model, new[] { gen, pump, gen }, 777).Prepare();

            Assert.Equal(777L, model.FindLink("GCL_PwrRel").mlInfo.cost);
            Assert.Equal(2L, model.FindLink("GCL_BNK").mlInfo.cost);
            // CHJ_PwrRel belongs to neither target, so its cost stays 0.
            Assert.Equal(0L, model.FindLink("CHJ_PwrRel").mlInfo.cost);
        }
    }
}
