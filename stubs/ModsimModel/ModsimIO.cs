// Stand-in for the network model's file input/output (Melvorix.Modsim.ModsimIO): a plain text network
// format of this stand-in's own, its reader and writer, and the scenario data importer.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Melvorix.Modsim.ModsimModel;

namespace Melvorix.Modsim.ModsimIO
{
    /// <summary>
    /// Reads a network file (.xy). The format, one record a line, '#' starting a comment:
    ///
    ///   network start=2000-10-01 steps=4 timestep=Monthly units=AF/month scale=1 maxit=20
    ///   node NAME TYPE key=value ...
    ///   link NAME FROM TO key=value ...
    ///   unit NAME links=L1|L2 factor=0.00092 head=0 capacity=50
    ///   target NAME units=U1|U2 energy=60,65,70 up=10 down=10
    ///
    /// Names hold no spaces. Records come in this order: network first, a node before the links that name
    /// it, links before the units, units before the targets. Every key is optional.
    /// network: start (first day, yyyy-MM-dd), steps (number of time steps), timestep (Monthly, Weekly, Daily,
    ///   TenDays, FiveDays), units (flow units: cfs, kcfs, cms, AF/day, AF/month), scale (ScaleFactor: flows,
    ///   bounds and storages are held as round(value × scale)), maxit (iterations a time step may take).
    /// node TYPE: Reservoir, NonStorage, Demand or Sink. Keys:
    ///   inflow=v1,v2,...   inflow of each time step (the last value holds for later steps; any node type);
    ///   demand=v1,...      Demand nodes: water wanted each step;
    ///   priority=p         Demand: demand priority; Reservoir: priority of filling to the target (lower first);
    ///   storage=s min=v max=v target=v1,...   Reservoir: starting, minimum, maximum and target storage
    ///                      (no max: unbounded; no target: the maximum);
    ///   elev=v:e;v:e;...   Reservoir: volume–elevation curve;  tailwater=q:e;q:e;...  outflow–tailwater curve.
    /// link keys: lo, hi (bounds; no hi: unbounded), cost (integer, per scaled unit of flow), loss (loss
    ///   coefficient), lag=f0,f1,... (lag factors), spill=L1|L2 (the hydropower spill links of this link).
    /// unit keys: links (its flow links), factor (MWh per flow unit per elevation unit, negative for a pump),
    ///   head (used when its first link does not leave a reservoir), capacity (MW).
    /// target keys: units, energy=MWh of each step (the last value holds), up and down (reserve MW; default
    ///   the units' capacity).
    /// Units are the file's own: flows and volumes in the flow units per time step, elevations in one length
    /// unit, energy in MWh (see Hydropower.cs for the energy formula, Modsim.cs for priorities and costs).
    /// </summary>
    public static class XYFileReader
    {
        public static void Read(Model model, string file)
        {
            model.fname = file;
            Apply(model, file, true);
        }

        /// <summary>Applies the records of a file; define false changes existing elements only.</summary>
        internal static void Apply(Model model, string file, bool define)
        {
            List<Action> deferred = new List<Action>();
            string[] lines = File.ReadAllLines(file);
            for (int i = 0; i < lines.Length; i++)
            {
                try { ApplyLine(model, lines[i], define, deferred); }
                catch (Exception e) { throw new FormatException(file + ", line " + (i + 1) + ": " + e.Message, e); }
            }
            foreach (Action a in deferred) a();
        }

        private static void ApplyLine(Model model, string line, bool define, List<Action> deferred)
        {
            string[] tokens = line.Split('#')[0].Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            if (tokens.Length == 0) return;
            string[] pos = tokens.Where(t => !t.Contains("=")).ToArray();
            Dictionary<string, string> keys = tokens.Where(t => t.Contains("=")).ToDictionary(t => t.Substring(0, t.IndexOf('=')).ToLowerInvariant(), t => t.Substring(t.IndexOf('=') + 1));
            switch (pos[0].ToLowerInvariant())
            {
                case "network":
                    foreach (var kv in keys) SetNetwork(model, kv.Key, kv.Value);
                    break;
                case "node":
                    Node node = define ? model.AddNode(pos[1], (NodeTypes)Enum.Parse(typeof(NodeTypes), pos[2], true)) : Found(model.FindNode(pos[1]), pos);
                    foreach (var kv in keys) SetNode(model, node, kv.Key, kv.Value);
                    break;
                case "link":
                    Link link = define ? model.AddLink(pos[1], Found(model.FindNode(pos[2]), pos), Found(model.FindNode(pos[3]), pos)) : Found(model.FindLink(pos[1]), pos);
                    foreach (var kv in keys) SetLink(model, link, kv.Key, kv.Value, deferred);
                    break;
                case "unit":
                    HydropowerUnit unit = define ? new HydropowerUnit { Name = pos[1], model = model } : Found(Array.Find(model.hydro.HydroUnits, u => u.Name == pos[1]), pos);
                    if (define) model.hydro.units.Add(unit);
                    foreach (var kv in keys) SetUnit(model, unit, kv.Key, kv.Value);
                    break;
                case "target":
                    HydropowerTarget target = define ? new HydropowerTarget { Name = pos[1], model = model } : Found(model.hydro.GetHydroTarget(pos[1]), pos);
                    if (define) model.hydro.targets.Add(target);
                    if (define && !keys.ContainsKey("energy")) keys["energy"] = "0";
                    foreach (var kv in keys) SetTarget(model, target, kv.Key, kv.Value);
                    if (define && !keys.ContainsKey("up")) target.UpReserveCapacityMW = target.PowerCapacityMW;
                    if (define && !keys.ContainsKey("down")) target.DownReserveCapacityMW = target.PowerCapacityMW;
                    break;
                default:
                    throw new FormatException("unknown record " + pos[0]);
            }
        }

        private static T Found<T>(T item, string[] pos) where T : class
        {
            if (item == null) throw new FormatException("no such element in: " + string.Join(" ", pos));
            return item;
        }

        private static void SetNetwork(Model model, string key, string v)
        {
            switch (key)
            {
                case "start": model.TimeStepStart = DateTime.ParseExact(v, "yyyy-MM-dd", CultureInfo.InvariantCulture); break;
                case "steps": model.NumberOfTimeSteps = int.Parse(v, CultureInfo.InvariantCulture); break;
                case "timestep": model.timeStep = new ModsimUserDefinedTimeStep((ModsimRunTimeStep)Enum.Parse(typeof(ModsimRunTimeStep), v, true)); break;
                case "units": model.FlowUnits = new ModsimUnits(v); break;
                case "scale": model.ScaleFactor = D(v); break;
                case "maxit": model.maxit = int.Parse(v, CultureInfo.InvariantCulture); break;
                default: throw new FormatException("unknown network key " + key);
            }
        }

        private static void SetNode(Model model, Node n, string key, string v)
        {
            switch (key)
            {
                case "inflow": n.m.inflow.SetValues(model, List(v)); break;
                case "demand": n.m.demand.SetValues(model, List(v)); break;
                case "target": n.m.target.SetValues(model, List(v)); break;
                case "priority": n.m.priority = int.Parse(v, CultureInfo.InvariantCulture); break;
                case "storage": n.m.starting_volume = D(v); break;
                case "min": n.m.min_volume = D(v); break;
                case "max": n.m.max_volume = D(v); break;
                case "elev": Pairs(v, out n.m.elevVolumes, out n.m.elevations); break;
                case "tailwater": Pairs(v, out n.m.tailFlows, out n.m.tailElevations); break;
                default: throw new FormatException("unknown node key " + key);
            }
        }

        private static void SetLink(Model model, Link l, string key, string v, List<Action> deferred)
        {
            switch (key)
            {
                case "lo": l.mlInfo.lo = model.Scaled(D(v)); break;
                case "hi": l.mlInfo.hi = model.Scaled(D(v)); break;
                case "cost": l.mlInfo.cost = long.Parse(v, CultureInfo.InvariantCulture); break;
                case "loss": l.m.loss_coef = D(v); break;
                case "lag": l.m.lagfactors = List(v); break;
                case "spill": deferred.Add(() => l.mlInfo.hydroSpillLinks = Names(v).Select(s => Found(model.FindLink(s), new[] { "spill", s })).ToArray()); break;
                default: throw new FormatException("unknown link key " + key);
            }
        }

        private static void SetUnit(Model model, HydropowerUnit u, string key, string v)
        {
            switch (key)
            {
                case "links": u.FlowLinks = Names(v).Select(s => Found(model.FindLink(s), new[] { "links", s })).ToArray(); break;
                case "factor": u.PowerFactor = D(v); break;
                case "head": u.Head = D(v); break;
                case "capacity": u.PowerCapacityMW = D(v); break;
                default: throw new FormatException("unknown unit key " + key);
            }
        }

        private static void SetTarget(Model model, HydropowerTarget t, string key, string v)
        {
            switch (key)
            {
                case "units": t.HydroUnits = HydropowerUnit.GetHydroUnitsFromString(model, v); break;
                case "energy":
                    double[] e = List(v);
                    t.EnergyTargets = new double[Math.Max(e.Length, model.NumberOfTimeSteps), 1];
                    for (int i = 0; i < t.EnergyTargets.GetLength(0); i++) t.EnergyTargets[i, 0] = e[Math.Min(i, e.Length - 1)];
                    break;
                case "up": t.UpReserveCapacityMW = D(v); break;
                case "down": t.DownReserveCapacityMW = D(v); break;
                default: throw new FormatException("unknown target key " + key);
            }
        }

        private static double D(string v) { return double.Parse(v, CultureInfo.InvariantCulture); }
        private static double[] List(string v) { return v.Split(',').Select(D).ToArray(); }
        private static string[] Names(string v) { return v.Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries); }
        private static void Pairs(string v, out double[] xs, out double[] ys)
        {
            double[][] pairs = v.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split(':').Select(D).ToArray()).ToArray();
            xs = pairs.Select(p => p[0]).ToArray();
            ys = pairs.Select(p => p[1]).ToArray();
        }
    }

    /// <summary>The versions a network file may be written as; all give the one format of XYFileReader.</summary>
    public enum OutputVersionType { Latest, OPTIMIZED, _100000, Version_100000_TimeStepRev_Compressed, B17_4 }

    /// <summary>Writes a model in the format XYFileReader reads (artificial nodes and links left out).</summary>
    public static class XYFileWriter
    {
        /// <summary>Accepted for the callers' sake; every level writes the whole network.</summary>
        public enum CompressionLevelTypes { ShortList, Medium, Extreme, Type3, Save_Everything }

        public static void Write(Model model, string file, CompressionLevelTypes compression, OutputVersionType version)
        {
            double s = model.ScaleFactor;
            using (StreamWriter w = new StreamWriter(file))
            {
                w.WriteLine("# Network written by XYFileWriter; the format is described at the top of XYFileReader.");
                w.WriteLine("network start=" + model.TimeStepStart.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + " steps=" + model.NumberOfTimeSteps +
                            " timestep=" + model.timeStep.TSType + " units=" + model.FlowUnits.Name + " scale=" + N(s) + " maxit=" + model.maxit);
                foreach (Node n in model.Nodes_All.Where(n => !n.isArtificial))
                {
                    List<string> r = new List<string> { "node", n.name, n.nodeType.ToString() };
                    Series(r, "inflow", n.m.inflow);
                    Series(r, "demand", n.m.demand);
                    Series(r, "target", n.m.target);
                    if (n.nodeType == NodeTypes.Demand || n.nodeType == NodeTypes.Reservoir) r.Add("priority=" + n.m.priority);
                    if (n.nodeType == NodeTypes.Reservoir)
                    {
                        r.Add("storage=" + N(n.m.starting_volume));
                        r.Add("min=" + N(n.m.min_volume));
                        if (n.m.max_volume >= 0) r.Add("max=" + N(n.m.max_volume));
                    }
                    if (n.m.elevVolumes.Length > 0) r.Add("elev=" + string.Join(";", n.m.elevVolumes.Select((v, i) => N(v) + ":" + N(n.m.elevations[i]))));
                    if (n.m.tailFlows.Length > 0) r.Add("tailwater=" + string.Join(";", n.m.tailFlows.Select((v, i) => N(v) + ":" + N(n.m.tailElevations[i]))));
                    w.WriteLine(string.Join(" ", r));
                }
                foreach (Link l in model.Links_All.Where(l => !l.mlInfo.isArtificial))
                {
                    Node to = l.mlInfo.hydroControl != null ? l.mlInfo.hydroControl.to : l.to;
                    List<string> r = new List<string> { "link", l.name, l.from.name, to.name, "lo=" + N(l.mlInfo.lo / s), "cost=" + l.mlInfo.cost };
                    if (l.mlInfo.hi != Link.DefaultHi) r.Add("hi=" + N(l.mlInfo.hi / s));
                    if (l.m.loss_coef != 0) r.Add("loss=" + N(l.m.loss_coef));
                    if (!(l.m.lagfactors.Length == 1 && l.m.lagfactors[0] == 1.0)) r.Add("lag=" + string.Join(",", l.m.lagfactors.Select(N)));
                    if (l.mlInfo.hydroSpillLinks != null) r.Add("spill=" + string.Join("|", l.mlInfo.hydroSpillLinks.Select(x => x.name)));
                    w.WriteLine(string.Join(" ", r));
                }
                foreach (HydropowerUnit u in model.hydro.HydroUnits)
                    w.WriteLine("unit " + u.Name + " links=" + string.Join("|", u.FlowLinks.Select(l => l.name)) + " factor=" + N(u.PowerFactor) + " head=" + N(u.Head) + " capacity=" + N(u.PowerCapacityMW));
                foreach (HydropowerTarget t in model.hydro.HydroTargets)
                    w.WriteLine("target " + t.Name + " units=" + string.Join("|", t.HydroUnits.Select(u => u.Name)) +
                                " energy=" + string.Join(",", Enumerable.Range(0, t.EnergyTargets.GetLength(0)).Select(i => N(t.EnergyTargets[i, 0]))) +
                                " up=" + N(t.UpReserveCapacityMW) + " down=" + N(t.DownReserveCapacityMW));
            }
        }

        private static string N(double v) { return v.ToString("R", CultureInfo.InvariantCulture); }

        private static void Series(List<string> record, string key, TimeSeries ts)
        {
            if (ts.dataTable.Rows.Count > 0)
                record.Add(key + "=" + string.Join(",", Enumerable.Range(0, ts.dataTable.Rows.Count).Select(i => N(ts.getValue(i)))));
        }
    }

    /// <summary>
    /// Applies a scenario file to a model: records as in the network file (see XYFileReader) that name
    /// elements already there and give only the keys to change, e.g.
    ///   node Res inflow=900,1100     link Res_Spill hi=500 cost=10     target PH_Target energy=70
    ///   network maxit=30
    /// </summary>
    public class DataImporter
    {
        private readonly Model _model;
        private readonly string _file;

        public DataImporter(Model model, string file) { _model = model; _file = file; }

        public void Import() { XYFileReader.Apply(_model, _file, false); }
    }
}
