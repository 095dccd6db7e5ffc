/*
 * Runs each job of the iwpm optimization program inside this process: hydro scenarios through
 * Tester, the TDG, two-bus and wind lists, chunked runs solved by child processes, console
 * prompting, output analysis, and OptiModel objectives solved by ConditionalGradientSolver. The
 * static Data class supplies the shared data paths, a fresh temporary folder per test, scenario
 * lines, plain unoptimized solves as a baseline, and SQLite queries on the OUTPUT.mdb databases.
 * J6 and J7 swap the console streams and the current directory, which belong to the whole process,
 * and restore them in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using ASquared.ModelOptimization;
using ASquared.SymbolicMath;
using Melvorix.Modsim.ModsimIO;
using Melvorix.Modsim.ModsimModel;
using Mono.Data.Sqlite;
using Xunit;

namespace iwpm.optimization.Tests
{
    /// <summary>Test data beside the project, a fresh output folder per test, and the output database.</summary>
    static class Data
    {
        /// <summary>
        /// CodeBase is a file URI, turned into a local path; from an assembly folder such as
        /// bin/Debug, the two parent steps reach the project folder, whose data folder the other
        /// test project also uses.
        /// </summary>
        public static readonly string Dir = Path.GetFullPath(Path.Combine(
            Path.GetDirectoryName(new Uri(typeof(Data).Assembly.CodeBase).LocalPath), "..", "..", "data")) + "/";
        public static readonly string Xy = Dir + "gcl.xy";

        public static string NewDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "iwpm-" + Guid.NewGuid().ToString("N")) + "/";
            Directory.CreateDirectory(dir);
            return dir;
        }

        public static string Write(string file, params string[] lines)
        {
            File.WriteAllLines(file, lines);
            return file;
        }

        /// <summary>The values of one column of a query on an OUTPUT.mdb.</summary>
        public static List<double> Query(string mdb, string sql)
        {
            List<double> values = new List<double>();
            using (SqliteConnection conn = new SqliteConnection("Data Source=" + mdb))
            {
                conn.Open();
                using (SqliteDataReader r = new SqliteCommand(sql, conn).ExecuteReader())
                    while (r.Read()) values.Add(Convert.ToDouble(r[0]));
            }
            return values;
        }

        public static double Flow(string mdb, string link, int step)
        {
            // Step counts from 0 as TSIndex does; taking [0] throws when no row matches the link
            // and step.
            return Query(mdb, "SELECT o.Flow FROM LinksOutput o JOIN LinksInfo l ON l.LNumber = o.LNumber WHERE l.LName = '" + link + "' AND o.TSIndex = " + step)[0];
        }

        /// <summary>Σ |energy − target| over the steps and targets of an OUTPUT.mdb.</summary>
        public static double TargetMiss(string mdb)
        {
            return Query(mdb, "SELECT ABS(Energy - EnergyTarget) FROM HydroTargetOutput").Sum();
        }

        public static string PlainRun(string xy, string copy)
        {
            Model model = new Model();
            XYFileReader.Read(model, xy);
            // Setting fname before RunSolver names the output after the copy, so a copy path
            // ending in plain.xy yields plainOUTPUT.mdb, which J1's file listing expects without
            // any plain.xy beside it.
            model.fname = copy;
            Modsim.RunSolver(model);
            return Modsim.OutputFile(copy);
        }

        public static string HscenLine(string name, double weight, string outdir, string import)
        {
            // The weight goes through double's default formatting, so 1 becomes "1"; the import
            // file is appended as a last tab field only when given.
            return name + "\t" + weight + "\t0.001\t20\t" + Xy + "\t" + outdir + (import == null ? "" : "\t" + import);
        }
    }

    /// <summary>One test a job, each through the classes as the program joins them.</summary>
    [Collection("iwpm jobs")]
    public class JobTests
    {
        [Fact]
        public void J1_HydroScenarios_WriteOptimizedCopiesNearerTheTargets()
        {
            string dir = Data.NewDir();
            string file = Data.Write(dir + "runs.hscen", HydroScenario.Headers,
                Data.HscenLine("Base", 1, dir, null), Data.HscenLine("Dry", 1, dir, Data.Dir + "gcl_import.txt"));

            // Zero processes runs the list here rather than splitting it: the listing at the end
            // holds no runs_ chunk files, and the outputs are checked without polling.
            new Tester(file, 0, TestOption.HydroScenario).Run();

            Assert.Contains("inflow=70000", File.ReadAllText(dir + "gcl_Dry.xy"));
            Assert.DoesNotContain("inflow=70000", File.ReadAllText(dir + "gcl_Base.xy"));
            double plain = Data.TargetMiss(Data.PlainRun(Data.Xy, dir + "plain.xy"));
            // The optimized Base run must miss its targets by less than half as much as the plain
            // solve of the same network.
            Assert.True(Data.TargetMiss(dir + "gcl_BaseOUTPUT.mdb") < plain / 2);
            Assert.Equal(33000.0, Data.Query(dir + "gcl_DryOUTPUT.mdb", "SELECT EnergyTarget FROM HydroTargetOutput WHERE HTNumber = 2")[0]);
            // The copies and their output databases; SolveAll() writes no logs.
            Assert.Equal(new[] { "gcl_Base.xy", "gcl_BaseOUTPUT.mdb", "gcl_Dry.xy", "gcl_DryOUTPUT.mdb", "plainOUTPUT.mdb", "runs.hscen" },
                Directory.GetFiles(dir).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal));
        }

        [Fact]
        public void J2_TdgScenarios_LogTdgAndCutSpillWhenThresholdsAreCrossed()
        {
            string dir = Data.NewDir();
            string common = "\t" + Data.Dir + "tdg_weights.csv\t" + Data.Dir + "tdg_data.csv\t";
            // A backslash line is a comment and the short line is dropped; narrow differs from
            // wide in its range and the next field, [100,108] with 1000000 against [100,130] with
            // 1.
            GrandCouleeTDGList list = GrandCouleeTDGList.FromFile(Data.Write(dir + "runs.gctdg",
                "\\ a comment line",
                Data.Xy + "\t" + dir + "wide.xy" + common + "[100,130]\t1\t1\t1\t0.001\t20",
                Data.Xy + "\t" + dir + "short.xy" + common + "[100,130]\t1",
                Data.Xy + "\t" + dir + "narrow.xy" + common + "[100,108]\t1000000\t1\t1\t0.001\t20"));

            list.SolveAll();

            Assert.Equal(2, list.Count);
            Assert.False(list.ErrorOccurred);
            string[] log = File.ReadAllLines(dir + "narrow_log.csv");
            // The narrow log has three lines, the second of which ties GCL_Spill to a q_ variable.
            Assert.Equal(3, log.Length);
            Assert.Contains("GCL_Spill=q_", log[1]);
            Assert.EndsWith("^2\n", File.ReadAllText(dir + "narrow_debug.csv").Replace("\r", ""));
            double wide = Data.Flow(dir + "wideOUTPUT.mdb", "GCL_Spill", 1), narrow = Data.Flow(dir + "narrowOUTPUT.mdb", "GCL_Spill", 1);
            Assert.True(narrow < wide / 2, narrow + " vs " + wide);
            // SolveAll ran in this process, so the scenario log is the one named by this process
            // id beside the Tester assembly, listing the kept scenarios in file order.
            string scenarioLog = Path.GetDirectoryName(typeof(Tester).Assembly.Location) + "/Scenario_Log_" + System.Diagnostics.Process.GetCurrentProcess().Id + ".csv";
            Assert.Equal(new[] { "Name", "wide", "narrow" }, File.ReadAllLines(scenarioLog).Select(l => l.Split(',')[0]));
        }

        [Fact]
        public void J3_TwoBusScenarios_WritePowerRows()
        {
            string dir = Data.NewDir();
            GrandCouleeTestBusList list = GrandCouleeTestBusList.FromFile(Data.Write(dir + "runs.gc2bus",
                "TwoBus\t" + Data.Xy + "\t" + dir + "bus.xy\t" + Data.Dir + "left_power.txt\t" + Data.Dir + "right_power.txt\t1\t500"));

            list.SolveAll();

            string[][] rows = File.ReadAllLines(dir + "bus_power.csv").Skip(1).Select(l => l.Split(',')).ToArray();
            Assert.Equal(2, rows.Length);
            Assert.All(rows, r => Assert.Equal(14, r.Length));
            Assert.Equal(new[] { "600", "-100" }, rows[0].Skip(9).Take(2));
            Assert.Equal("500", rows[1][12]);
            Assert.True(File.Exists(dir + "bus_CGM.txt"));
        }

        [Fact]
        public void J4_WindScenarios_MoveTargetsByTheScaledDeviations()
        {
            string dir = Data.NewDir();
            GrandCouleeTestBusWindList list = GrandCouleeTestBusWindList.FromFile(Data.Write(dir + "runs.gcwind",
                "Wind\t" + Data.Xy + "\t" + dir + "wind.xy\t" + Data.Dir + "left_power.txt\t1\t500\t1.5"));

            list.SolveAll();

            Assert.False(list.ErrorOccurred);
            string[][] rows = File.ReadAllLines(dir + "wind_power.csv").Skip(1).Select(l => l.Split(',')).ToArray();
            Assert.Equal(2, rows.Length);
            Assert.Equal("900", rows[0][9]);
            Assert.Equal("-600", rows[1][9]);
            // Total load: the deviation plus the original targets (16500 + 36000 − 2000 + 1000).
            Assert.Equal(900 + 51500.0, double.Parse(rows[0][14]), 6);
            // Every row's column 13 must stay within the 500 given on the scenario line, with 1e-6
            // of slack for rounding.
            Assert.All(rows, r => Assert.True(Math.Abs(double.Parse(r[13])) <= 500 + 1e-6, r[13]));
        }

        [Fact]
        public void J5_TenScenariosOverThreeProcesses_ChunksOf3_3_4EachSolvedByAChild()
        {
            string dir = Data.NewDir();
            string[] lines = Enumerable.Range(1, 10).Select(i => Data.HscenLine("S" + i, 1, dir, null)).ToArray();
            string file = Data.Write(dir + "runs.hscen", lines);

            // Ten scenarios over three processes: each chunk gets 10 / 3 = 3 and the last also
            // takes the remainder 1, so 3, 3 and 4 scenarios, which the added header line turns
            // into 4, 4 and 5 lines.
            new Tester(file, 3, TestOption.HydroScenario).Run();

            // Each chunk file holds the header line and its scenarios.
            Assert.Equal(new[] { 4, 4, 5 }, Enumerable.Range(1, 3).Select(i => File.ReadAllLines(dir + "runs_" + i + ".hscen").Length));
            // The children may still be solving when Run returns, so the test polls every 200 ms
            // for up to 90 s until all ten databases appear.
            DateTime end = DateTime.Now.AddSeconds(90);
            while (Directory.GetFiles(dir, "*OUTPUT.mdb").Length < 10 && DateTime.Now < end) Thread.Sleep(200);
            Assert.Equal(10, Directory.GetFiles(dir, "*OUTPUT.mdb").Length);
        }

        [Fact]
        public void J6_PromptsUntilQuit_AndDropsABadLineWithItsMessage()
        {
            string dir = Data.NewDir();
            TextReader stdin = Console.In;
            TextWriter stdout = Console.Out;
            StringWriter output = new StringWriter();
            try
            {
                // Main with no arguments prompts for a path; the missing file is asked for again
                // and q then quits, so the prompt appears exactly twice.
                Console.SetIn(new StringReader(dir + "missing.hscen\nq\n"));
                Console.SetOut(output);
                Tester.Main(new string[0]);
                HydroScenarioList list = HydroScenarioList.FromFile(Data.Write(dir + "runs.hscen",
                    Data.HscenLine("Bad", 1, dir, null).Replace("\t1\t", "\tone\t"), Data.HscenLine("Good", 1, dir, null)));
                Assert.Equal(new[] { "Good" }, list.Select(s => s.Name));
            }
            finally
            {
                Console.SetIn(stdin);
                Console.SetOut(stdout);
            }
            string text = output.ToString();
            Assert.Equal(2, text.Split(new[] { "Please specify an existing scenarios file path (q-quit):" }, StringSplitOptions.None).Length - 1);
            Assert.Contains("Error reading HydroScenario:\nSystem.FormatException", text.Replace("\r", ""));
        }

        [Fact]
        public void J7_AnalyzeHydroOutput_WritesARowPerOutputDatabase()
        {
            string dir = Data.NewDir(), empty = Data.NewDir();
            Data.PlainRun(Data.Xy, dir + "a.xy");
            Data.PlainRun(Data.Xy, dir + "b.xy");

            AnalyzeHydroOutput.Main(new[] { dir + "any" });
            // The empty folder itself, given without a trailing separator.
            AnalyzeHydroOutput.Main(new[] { empty.TrimEnd('/') });

            string[] rows = File.ReadAllLines(dir + "analysis.csv");
            Assert.Equal("Name,N,Bias,MAE,RMSE,R,NSE", rows[0]);
            Assert.Equal(new[] { "aOUTPUT.mdb", "bOUTPUT.mdb" }, rows.Skip(1).Select(r => r.Split(',')[0]).OrderBy(n => n));
            Assert.All(rows.Skip(1), r => Assert.Equal("8", r.Split(',')[1]));
            // A folder with no databases still gets an analysis.csv holding only the header row.
            Assert.Equal(new[] { rows[0] }, File.ReadAllLines(empty + "analysis.csv"));
            // The folder given relative to the current directory is analyzed as the same folder.
            File.Delete(dir + "analysis.csv");
            string current = Environment.CurrentDirectory;
            try
            {
                Environment.CurrentDirectory = Path.GetTempPath();
                AnalyzeHydroOutput.Main(new[] { Path.GetFileName(dir.TrimEnd('/')) });
            }
            finally { Environment.CurrentDirectory = current; }
            Assert.Equal(rows.OrderBy(r => r), File.ReadAllLines(dir + "analysis.csv").OrderBy(r => r));
        }

        [Fact]
        public void J8_LagrangianAndUserDefinedObjectives_SolveANetwork()
        {
            string dir = Data.NewDir();
            LagrangianHydroInputs inputs = "GCL_Gen|CHJ_Gen\nBNK_Gen\n1\n0.5\n-100000 -100000";
            OptiModel lagrangian = new OptiModel(Data.Xy, ObjectiveFormulation.Lagrangian, inputs);
            // Renaming the network before solving puts the output in lagrangianOUTPUT.mdb in the
            // fresh folder, read at the end.
            lagrangian.MODSIMModel.fname = dir + "lagrangian.xy";
            new ConditionalGradientSolver(lagrangian).Solve();

            OptiModel user = new OptiModel(Data.Xy, ObjectiveFormulation.UserDefined, null);
            user.MODSIMModel.fname = dir + "user.xy";
            OptiFunctionBase release = new OptiFunctionBase(user.MODSIMModel);
            // Casting the name to Symbol builds a symbolic variable; the square of q_2 − 50000 is
            // smallest at q_2 = 50000, and the end checks GCL_PwrRel's step-0 flow within 10 of
            // that value.
            release.ObjectiveFunction = ((Symbol)"q_2" - 50000.0) ^ 2.0;
            user.objective = release;
            new ConditionalGradientSolver(user).Solve();

            // The decomposition form drops the non-dispatchable term when there are no such units.
            LagrangianHydro decomposed = new LagrangianHydro(user.MODSIMModel, "GCL_Gen|CHJ_Gen", "", 1, new[] { 0.5 }, new double[0]);
            decomposed.UseOptimalityConditionDecomp = true;
            decomposed.EnergyDeficit = new[] { 0.0 };
            decomposed.EnergyTargets = new[] { 30000.0, 15000.0 };
            decomposed.Initialize();
            Assert.Contains("q_2", decomposed.ObjectiveFunction.Variables());

            string plain = Data.PlainRun(Data.Xy, dir + "plain.xy");
            // The plain solve releases 60000 through GCL_PwrRel at step 0 and the Lagrangian run
            // 80000, so the objective moves the release.
            Assert.Equal(60000.0, Data.Flow(plain, "GCL_PwrRel", 0));
            Assert.Equal(80000.0, Data.Flow(dir + "lagrangianOUTPUT.mdb", "GCL_PwrRel", 0));
            Assert.Equal(150000.0, Data.Flow(dir + "lagrangianOUTPUT.mdb", "CHJ_PwrRel", 0));
            Assert.InRange(Data.Flow(dir + "userOUTPUT.mdb", "GCL_PwrRel", 0), 49990, 50010);
        }
    }
}
