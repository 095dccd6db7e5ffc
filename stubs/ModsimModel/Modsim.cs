// Stand-in for the network model's solver: Modsim.RunSolver runs the time steps of a Model, each as
// iterations of a min-cost network-flow solve on integer (scaled) flows, fires the model's events, and
// writes "<network without .xy>OUTPUT.mdb" (SQLite) at the end.
//
// The network of a time step: each node's inflow (and a reservoir's start storage) is supplied at the
// node; all water ends in one artificial sink through these arcs:
//   demand node → sink: up to the demand, cost 10·priority − 10000 (lower priority numbers first);
//   reservoir → sink (its end storage): up to the minimum volume at cost −1000000, up to the target at
//     cost 10·priority − 10000, up to the maximum volume at cost −1 (kept rather than spilled);
//   sink node → sink: unbounded at cost 0.
// The links carry their own lo, hi and cost. The flow is the cheapest that moves all the supply.
// Output tables (flows and volumes in real units): TimeSteps(TSIndex, TSDate, EndDate), NodesInfo(NNumber,
// NName, NType = the NodeTypes name), LinksInfo(LNumber, LName, FromNode, ToNode), LinksOutput(LNumber,
// TSIndex, Flow, LMax, Flow_MF, NetFlux_MF; the last two 0, for the groundwater side), DEMOutput(NNo, TSIndex,
// Demand, Surf_In, Shortage), NON_STOROutput(NNo, TSIndex, Inflow), HydroTargetOutput(TSIndex, HTNumber,
// Energy, EnergyTarget).
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Mono.Data.Sqlite;

namespace Melvorix.Modsim.ModsimModel
{
    public static class Modsim
    {
        /// <summary>
        /// Each time step: iterations of network solve, hydro.Update and Compliant_Converged (whose handlers may
        /// overwrite link flows; the step keeps them) until mInfo.convgHydro is set or maxit iterations ran.
        /// With no Compliant_Converged handler a step also ends after one iteration when hydro is inactive,
        /// else when the flows repeat. Then Compliant_ConvergedFinal and the step's outputs.
        /// </summary>
        public static void RunSolver(Model model)
        {
            ModelInfo mi = model.mInfo;
            Node[] nodes = model.Nodes_All;
            OutputTables output = new OutputTables(model);
            model.FireOnMessage("Solving " + model.fname + ": " + model.NumberOfTimeSteps + " time steps.");
            foreach (Node n in nodes) n.mnInfo.start_storage = model.Scaled(n.m.starting_volume);
            SetStep(model, 0);
            model.FireInit();
            for (int t = 0; t < model.NumberOfTimeSteps; t++)
            {
                SetStep(model, t);
                mi.convgHydro = false;
                foreach (Node n in nodes) n.mnInfo.start_storage = t == 0 ? model.Scaled(n.m.starting_volume) : n.mnInfo.end_storage;
                long[] previous = null;
                for (mi.Iteration = 0; ; mi.Iteration++)
                {
                    if (model.hydro.IterativeTechnique != IterativeSolutionTechnique.None) model.hydro.SetControlBounds();
                    SolveNetwork(model, nodes);
                    model.hydro.Update();
                    model.FireConverged();
                    long[] flows = model.Links_All.Select(l => l.mlInfo.flow).ToArray();
                    bool plainDone = !model.HasIterationHandlers && (!model.hydro.IsActive || (previous != null && flows.SequenceEqual(previous)));
                    if (mi.convgHydro || mi.Iteration + 1 >= model.maxit || plainDone) break;
                    previous = flows;
                }
                model.hydro.Update();
                model.FireConvergedFinal();
                model.hydro.Update();
                output.AddStep(t);
            }
            string file = OutputFile(model.fname);
            output.Write(file);
            model.FireOnMessage("Output written to " + file);
        }

        /// <summary>"dir/net.xy" gives "dir/netOUTPUT.mdb".</summary>
        public static string OutputFile(string networkFile)
        {
            string file = NativePath(networkFile);
            return file.Substring(0, file.Length - Path.GetExtension(file).Length) + "OUTPUT.mdb";
        }

        /// <summary>The path with the platform's separator: SQLite opens files natively, past Mono's path mapping.</summary>
        internal static string NativePath(string path) { return path.Replace('\\', Path.DirectorySeparatorChar); }

        private static void SetStep(Model model, int t)
        {
            model.mInfo.CurrentModelTimeStepIndex = t;
            model.mInfo.CurrentBegOfPeriodDate = model.StepDate(t);
            model.mInfo.MonthIndex = model.mInfo.CurrentBegOfPeriodDate.Month - 1;
        }

        private static long PriorityCost(int priority) { return 10L * priority - 10000L; }

        private static void SolveNetwork(Model model, Node[] nodes)
        {
            int t = model.mInfo.CurrentModelTimeStepIndex, sink = nodes.Length;
            long[] b = new long[nodes.Length + 1];
            foreach (Node n in nodes)
                b[n.number - 1] = model.Scaled(n.m.inflow.getValue(t)) + (n.nodeType == NodeTypes.Reservoir ? n.mnInfo.start_storage : 0);
            b[sink] = -b.Sum();
            Link[] links = model.Links_All;
            long inf = b.Sum(x => Math.Abs(x)) + links.Sum(l => Math.Abs(l.mlInfo.lo)) + 1;
            FlowNetwork net = new FlowNetwork(nodes.Length + 1);
            int[] arcs = links.Select(l => net.AddArc(l.from.number - 1, l.to.number - 1, l.mlInfo.lo, Math.Min(l.mlInfo.hi, l.mlInfo.lo + inf), l.mlInfo.cost)).ToArray();
            foreach (Node n in nodes)
            {
                int i = n.number - 1;
                if (n.nodeType == NodeTypes.Demand)
                    net.AddArc(i, sink, 0, model.Scaled(n.m.demand.getValue(t)), PriorityCost(n.m.priority));
                else if (n.nodeType == NodeTypes.Sink)
                    net.AddArc(i, sink, 0, inf, 0);
                else if (n.nodeType == NodeTypes.Reservoir)
                {
                    long min = model.Scaled(n.m.min_volume), max = n.m.max_volume < 0 ? inf : model.Scaled(n.m.max_volume);
                    long target = n.m.target.dataTable.Rows.Count == 0 ? max : Math.Min(max, Math.Max(min, model.Scaled(n.m.target.getValue(t))));
                    net.AddArc(i, sink, 0, min, -1000000);
                    net.AddArc(i, sink, 0, target - min, PriorityCost(n.m.priority));
                    net.AddArc(i, sink, 0, max - target, -1);
                }
            }
            if (!net.Solve(b))
                model.FireOnError("No feasible flow in time step " + t + " (" + model.mInfo.CurrentBegOfPeriodDate.ToShortDateString() + "): water has nowhere to go or a lower bound cannot be met.");
            for (int k = 0; k < links.Length; k++) links[k].mlInfo.flow = net.Flow(arcs[k]);
        }
    }

    /// <summary>
    /// Min-cost flow with lower bounds and any sign of costs, by successive shortest paths: lower bounds are
    /// sent first, arcs of negative cost start saturated, and the imbalances left are routed along cheapest
    /// residual paths (Bellman-Ford queue) from an extra source to an extra sink.
    /// </summary>
    internal class FlowNetwork
    {
        private readonly int _n;
        private readonly List<int> _to = new List<int>();
        private readonly List<long> _cap = new List<long>(), _cost = new List<long>(), _lo = new List<long>();
        private readonly List<int>[] _adj;

        public FlowNetwork(int n)
        {
            _n = n;
            _adj = Enumerable.Range(0, n + 2).Select(i => new List<int>()).ToArray();
        }

        public int AddArc(int u, int v, long lo, long hi, long cost)
        {
            _lo.Add(lo);
            return Edge(u, v, Math.Max(0, hi - lo), cost);
        }

        private int Edge(int u, int v, long cap, long cost)
        {
            int e = _to.Count;
            _to.Add(v); _cap.Add(cap); _cost.Add(cost); _adj[u].Add(e);
            _to.Add(u); _cap.Add(0); _cost.Add(-cost); _adj[v].Add(e + 1);
            return e;
        }

        public long Flow(int e) { return _lo[e / 2] + _cap[e + 1]; }

        /// <summary>b: supply (+) or demand (−) of each node, summing to zero. False when not all can be routed.</summary>
        public bool Solve(long[] b)
        {
            long[] excess = new long[_n];
            Array.Copy(b, excess, _n);
            int arcs = _lo.Count;
            for (int k = 0; k < arcs; k++)
            {
                int e = 2 * k, u = _to[e + 1], v = _to[e];
                long push = _lo[k] + (_cost[e] < 0 ? _cap[e] : 0);
                if (_cost[e] < 0) { _cap[e + 1] += _cap[e]; _cap[e] = 0; }
                excess[u] -= push;
                excess[v] += push;
            }
            int s = _n, z = _n + 1;
            long need = 0;
            for (int i = 0; i < _n; i++)
            {
                if (excess[i] > 0) { Edge(s, i, excess[i], 0); need += excess[i]; }
                else if (excess[i] < 0) Edge(i, z, -excess[i], 0);
            }
            long[] dist = new long[_n + 2];
            int[] via = new int[_n + 2];
            while (need > 0)
            {
                for (int i = 0; i < dist.Length; i++) { dist[i] = long.MaxValue; via[i] = -1; }
                dist[s] = 0;
                Queue<int> queue = new Queue<int>(new[] { s });
                bool[] queued = new bool[_n + 2];
                while (queue.Count > 0)
                {
                    int u = queue.Dequeue();
                    queued[u] = false;
                    foreach (int e in _adj[u])
                        if (_cap[e] > 0 && dist[u] + _cost[e] < dist[_to[e]])
                        {
                            dist[_to[e]] = dist[u] + _cost[e];
                            via[_to[e]] = e;
                            if (!queued[_to[e]]) { queued[_to[e]] = true; queue.Enqueue(_to[e]); }
                        }
                }
                if (via[z] < 0) return false;
                long f = need;
                for (int v = z; v != s; v = _to[via[v] ^ 1]) f = Math.Min(f, _cap[via[v]]);
                for (int v = z; v != s; v = _to[via[v] ^ 1]) { _cap[via[v]] -= f; _cap[via[v] ^ 1] += f; }
                need -= f;
            }
            return true;
        }
    }

    /// <summary>The output tables, gathered step by step and written to SQLite at the end of the run.</summary>
    internal class OutputTables
    {
        private static readonly string[][] Schema =
        {
            new[] { "TimeSteps", "TSIndex INTEGER", "TSDate DATETIME", "EndDate DATETIME" },
            new[] { "NodesInfo", "NNumber INTEGER", "NName TEXT", "NType TEXT" },
            new[] { "LinksInfo", "LNumber INTEGER", "LName TEXT", "FromNode INTEGER", "ToNode INTEGER" },
            new[] { "LinksOutput", "LNumber INTEGER", "TSIndex INTEGER", "Flow DOUBLE", "LMax DOUBLE", "Flow_MF DOUBLE", "NetFlux_MF DOUBLE" },
            new[] { "DEMOutput", "NNo INTEGER", "TSIndex INTEGER", "Demand DOUBLE", "Surf_In DOUBLE", "Shortage DOUBLE" },
            new[] { "NON_STOROutput", "NNo INTEGER", "TSIndex INTEGER", "Inflow DOUBLE" },
            new[] { "HydroTargetOutput", "TSIndex INTEGER", "HTNumber INTEGER", "Energy DOUBLE", "EnergyTarget DOUBLE" },
        };
        private readonly Dictionary<string, List<object[]>> _rows = Schema.ToDictionary(s => s[0], s => new List<object[]>());
        private readonly Model _model;

        public OutputTables(Model model)
        {
            _model = model;
            foreach (Node n in model.Nodes_All) _rows["NodesInfo"].Add(new object[] { n.number, n.name, n.nodeType.ToString() });
            foreach (Link l in model.Links_All) _rows["LinksInfo"].Add(new object[] { l.number, l.name, l.from.number, l.to.number });
        }

        public void AddStep(int t)
        {
            double s = _model.ScaleFactor;
            DateTime date = _model.mInfo.CurrentBegOfPeriodDate;
            _rows["TimeSteps"].Add(new object[] { t, date, _model.timeStep.IncrementDate(date).AddDays(-1) });
            foreach (Link l in _model.Links_All) _rows["LinksOutput"].Add(new object[] { l.number, t, l.mlInfo.flow / s, l.mlInfo.hi / s, 0.0, 0.0 });
            foreach (Node n in _model.Nodes_All)
            {
                if (n.nodeType == NodeTypes.Demand)
                    _rows["DEMOutput"].Add(new object[] { n.number, t, n.mnInfo.demand / s, n.mnInfo.link_inflow / s, n.mnInfo.shortage / s });
                else if (n.nodeType == NodeTypes.NonStorage)
                    _rows["NON_STOROutput"].Add(new object[] { n.number, t, n.mnInfo.total_inflow / s });
            }
            HydropowerTarget[] targets = _model.hydro.HydroTargets;
            for (int i = 0; i < targets.Length; i++) _rows["HydroTargetOutput"].Add(new object[] { t, i + 1, targets[i].Energy, targets[i].EnergyTarget });
        }

        public void Write(string file)
        {
            if (File.Exists(file)) File.Delete(file);
            using (SqliteConnection conn = new SqliteConnection("Data Source=" + file))
            {
                conn.Open();
                using (SqliteTransaction tr = conn.BeginTransaction())
                {
                    foreach (string[] table in Schema)
                    {
                        using (SqliteCommand create = new SqliteCommand("CREATE TABLE " + table[0] + " (" + string.Join(", ", table.Skip(1)) + ")", conn, tr))
                            create.ExecuteNonQuery();
                        string[] names = table.Skip(1).Select(c => c.Split(' ')[0]).ToArray();
                        using (SqliteCommand insert = new SqliteCommand("INSERT INTO " + table[0] + " VALUES (" + string.Join(", ", names.Select(c => "@" + c)) + ")", conn, tr))
                        {
                            foreach (string c in names) insert.Parameters.Add(new SqliteParameter("@" + c));
                            foreach (object[] row in _rows[table[0]])
                            {
                                for (int i = 0; i < row.Length; i++) insert.Parameters[i].Value = row[i];
                                insert.ExecuteNonQuery();
                            }
                        }
                    }
                    tr.Commit();
                }
            }
        }
    }
}
