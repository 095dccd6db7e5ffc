using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Melvorix.Modsim.ModsimIO;
using Melvorix.Modsim.ModsimModel;
using Melvorix.Modsim.NetworkUtils;
using Xunit;

namespace ModsimModel.Tests
{
    public class ModelTests : IDisposable
    {
        // A reservoir releasing through a powerhouse or a spill to a junction that serves a city and passes
        // a minimum flow to the outlet; flows scaled by 100.
        private const string Network = @"
network start=2000-10-01 steps=4 timestep=Monthly units=AF/month scale=100 maxit=20
node Res Reservoir inflow=1000,1200,800,600 storage=5000 min=1000 max=10000 target=5000,5000,5000,6500 priority=50 elev=0:4000;10000:4100 tailwater=0:3950;2000:3960
node Junction NonStorage
node City Demand demand=700 priority=60
node Outlet Sink
link Res_PwrRel Res Junction hi=900
link Res_Spill Res Junction cost=5
link Junction_City Junction City
link Junction_Outlet Junction Outlet lo=50
unit PH links=Res_PwrRel factor=0.00092 capacity=1
target PH_Target units=PH energy=60,70,65,60
";
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "ModsimModelTests_" + Guid.NewGuid().ToString("N"));

        public ModelTests() { Directory.CreateDirectory(_dir); }
        public void Dispose() { Directory.Delete(_dir, true); }

        private Model Read(string text = Network)
        {
            string file = Path.Combine(_dir, "net.xy");
            File.WriteAllText(file, text);
            Model model = new Model();
            XYFileReader.Read(model, file);
            return model;
        }

        [Fact]
        public void NetworkSolvesToPriorityFlowsAndWritesOutputTables()
        {
            Model model = Read();
            List<long[]> flows = new List<long[]>();
            List<long> storage = new List<long>();
            model.Compliant_ConvergedFinal += (s, e) =>
            {
                flows.Add(model.Links_All.Select(l => l.mlInfo.flow).ToArray());
                storage.Add(model.FindNode("Res").mnInfo.end_storage);
            };
            Modsim.RunSolver(model);

            // City and the 50 minimum flow are served while storage is at its target; in the last step the
            // higher-priority target (6500) takes the water and the city is short. Flows are scaled by 100.
            Assert.Equal(new long[] { 75000, 0, 70000, 5000 }, flows[0]);
            Assert.Equal(new long[] { 5000, 0, 0, 5000 }, flows[3]);
            Assert.Equal(new long[] { 525000, 570000, 575000, 630000 }, storage.ToArray());

            DBUtil db = new DBUtil(Path.Combine(_dir, "netOUTPUT.mdb"), true, ",", false, MSType.DEFAULT);
            db.Open();
            DataTable links = db.GetTable("SELECT Flow FROM LinksOutput WHERE LNumber = 1 ORDER BY TSIndex", "L");
            DataTable shortage = db.GetTable("SELECT DEMOutput.TSIndex, Shortage FROM DEMOutput INNER JOIN NodesInfo ON NodesInfo.NNumber = DEMOutput.NNo WHERE NType = 'Demand' AND Shortage > 0", "D");
            DataTable hydro = db.GetTable("SELECT * FROM HydroTargetOutput ORDER BY TSIndex", "H");
            Assert.Null(db.GetTable("SELECT * FROM NoSuchTable", "X"));
            db.Close();
            Assert.Equal(new[] { 750.0, 750, 750, 50 }, links.Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r[0])));
            Assert.Equal(3L, Convert.ToInt64(shortage.Rows.Cast<DataRow>().Single()[0]));
            Assert.Equal(700.0, Convert.ToDouble(shortage.Rows[0][1]));
            // Energy = 0.00092 × 750 × (4051.25 − 3953.75) in step 0, against the target 60.
            Assert.Equal(67.275, Convert.ToDouble(hydro.Rows[0][2]), 9);
            Assert.Equal(60.0, Convert.ToDouble(hydro.Rows[0][3]));
        }

        [Fact]
        public void IterationsRestartEachStepEventsKeepOrderAndHandlerFlowsStay()
        {
            Model model = Read();
            model.maxit = 3;
            List<string> events = new List<string>();
            // The optimization code reads energies at Init; that must not move the starting storage.
            model.Compliant_Init += (s, e) => { events.Add("init"); model.hydro.Update(); };
            model.Compliant_Converged += (s, e) =>
            {
                events.Add("it" + model.mInfo.CurrentModelTimeStepIndex + "." + model.mInfo.Iteration);
                if (model.mInfo.CurrentModelTimeStepIndex == 0 && model.mInfo.Iteration == 1)
                {
                    model.FindLink("Res_PwrRel").mlInfo.flow += 5000;
                    model.FindLink("Junction_Outlet").mlInfo.flow += 5000;
                    model.mInfo.convgHydro = true;
                }
            };
            long storage0 = 0;
            model.Compliant_ConvergedFinal += (s, e) =>
            {
                events.Add("final" + model.mInfo.CurrentModelTimeStepIndex);
                if (model.mInfo.CurrentModelTimeStepIndex == 0) storage0 = model.FindNode("Res").mnInfo.end_storage;
            };
            model.NumberOfTimeSteps = 2;
            Modsim.RunSolver(model);

            // Step 0 ends when the handler sets convgHydro, step 1 (convgHydro reset) at maxit.
            Assert.Equal(new[] { "init", "it0.0", "it0.1", "final0", "it1.0", "it1.1", "it1.2", "final1" }, events);
            // The 50 released by the handler stays out of storage.
            Assert.Equal(520000, storage0);

            // With no iteration handler a step takes one iteration, or two (until the flows repeat) with hydro active.
            foreach (bool active in new[] { false, true })
            {
                Model plain = Read();
                plain.hydro.IsActive = active;
                int last = -1;
                plain.Compliant_ConvergedFinal += (s, e) => last = plain.mInfo.Iteration;
                Modsim.RunSolver(plain);
                Assert.Equal(active ? 1 : 0, last);
            }
        }

        [Fact]
        public void EnergySymbolsEqualTheNumbersAtCurrentFlows()
        {
            Model model = Read();
            model.NumberOfTimeSteps = 1;
            Modsim.RunSolver(model);
            HydropowerTarget target = model.hydro.GetHydroTarget("PH_Target");
            HydroTargetCalculator calc = new HydroTargetCalculator(model, new[] { target });
            HydroCalculator units = new HydroCalculator(model, HydropowerUnit.GetHydroUnitsFromString(model, "PH"));
            foreach (long release in new long[] { 75000, 60000 })
            {
                // Moving flow from the powerhouse to the spill keeps the storage and lowers the energy.
                model.FindLink("Res_Spill").mlInfo.flow = 75000 - release;
                model.FindLink("Res_PwrRel").mlInfo.flow = release;
                calc.Initialize();
                string[] vars = calc.Energy(0).Variables().ToArray();
                double[] values = vars.Select(v => model.Links_All[int.Parse(v.Substring(2)) - 1].mlInfo.flow / 100.0).ToArray();
                Assert.Equal(new[] { "q_1", "q_2" }, vars.OrderBy(v => v));
                Assert.Equal(target.Energy, calc.Energy(0).Subs(vars, values).ToDouble(), 9);
                Assert.Equal(target.Energy, units.Energy(0).Subs(vars, values).ToDouble(), 9);
                Assert.Equal(Math.Pow(target.Energy - 60, 2), calc.TotalSqrEnergyDiff().Subs(vars, values).ToDouble(), 6);
            }
            Assert.Equal(0.00092 * 600 * 97.5, target.Energy, 9);
        }

        [Fact]
        public void WriterWritesWhatTheReaderReadsAndImportsChangeTheModel()
        {
            Model model = Read();
            string first = Path.Combine(_dir, "first.xy"), second = Path.Combine(_dir, "second.xy");
            // The iterative technique splits the powerhouse link with artificial control links, which stay out of the file.
            model.hydro.IterativeTechnique = IterativeSolutionTechnique.MaximizeMakeAvailableHydropower;
            Assert.Equal(6, model.Links_All.Length);
            XYFileWriter.Write(model, first, XYFileWriter.CompressionLevelTypes.ShortList, OutputVersionType.OPTIMIZED);
            Model copy = new Model();
            XYFileReader.Read(copy, first);
            XYFileWriter.Write(copy, second, XYFileWriter.CompressionLevelTypes.Extreme, OutputVersionType.Latest);
            Assert.Equal(File.ReadAllText(first), File.ReadAllText(second));
            Assert.Equal(4, copy.Links_All.Length);
            Assert.Equal("Junction", copy.FindLink("Res_PwrRel").to.name);

            string import = Path.Combine(_dir, "scenario.txt");
            File.WriteAllText(import, "node City demand=800\nlink Res_PwrRel hi=700 cost=3\ntarget PH_Target energy=55\n");
            new DataImporter(copy, import).Import();
            Assert.Equal(800, copy.FindNode("City").m.demand.getValue(2));
            Assert.Equal(70000, copy.FindLink("Res_PwrRel").mlInfo.hi);
            Assert.Equal(3, copy.FindLink("Res_PwrRel").mlInfo.cost);
            Assert.Equal(55, copy.hydro.GetHydroTarget("PH_Target").EnergyTargets[3, 0]);

            File.WriteAllText(import, "link NoSuchLink hi=1\n");
            Assert.Throws<FormatException>(() => new DataImporter(copy, import).Import());
        }

        [Fact]
        public void ControlLinksAreBoundedByTheTargetAndInfeasibleStepsReportErrors()
        {
            Model model = Read();
            model.NumberOfTimeSteps = 1;
            model.hydro.IterativeTechnique = IterativeSolutionTechnique.Relaxation;
            model.hydro.SetHydroLinkCosts(10);
            model.hydro.IsActive = true;
            Modsim.RunSolver(model);
            Link control = model.FindLink("Res_PwrRel").mlInfo.hydroControl;
            // The control bound is the flow that meets the 60 MWh target at the current head.
            double head = model.FindNode("Res").mnInfo.avg_elevation - model.FindNode("Res").mnInfo.tail_elevation;
            Assert.Equal(60 / (0.00092 * head) * 100, control.mlInfo.hi, 1.0);
            Assert.Equal(-10, control.mlInfo.cost);
            Assert.Equal(model.FindLink("Res_PwrRel").mlInfo.flow, control.mlInfo.flow + model.FindLink("Res_PwrRel").mlInfo.hydroAdditional.mlInfo.flow);

            Model closed = Read("network steps=1\nnode A NonStorage inflow=10\nnode B NonStorage\nlink AB A B\n");
            List<string> errors = new List<string>();
            closed.OnModsimError += errors.Add;
            Modsim.RunSolver(closed);
            Assert.Contains("No feasible flow", errors.Single());
        }
    }
}
