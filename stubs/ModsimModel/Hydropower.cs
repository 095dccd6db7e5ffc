// Stand-in for the network model's hydropower module: units, energy targets, the hydro controller and
// the calculators that give energy as Symbols in the link-flow variables "q_<link number>".
//
// Energy of a unit in a time step (MWh) = PowerFactor × Q × H, where
//   Q = the sum of the unit's link flows in real model units (flow / ScaleFactor),
//   H = forebay elevation − tailwater elevation of the reservoir its first link leaves (average storage
//       of the step on the volume–elevation curve; tailwater at the reservoir's total link outflow), or
//       the unit's fixed Head when that node is not a reservoir,
//   PowerFactor = the unit's MWh per (flow unit × elevation unit), efficiency included; negative for pumps.
// The Symbol form is in the variables q_<link number>, each the link's flow in real units (flow / ScaleFactor,
// as the optimization's decisions are); H is linearized at the current flows, so at the current flows the
// Symbol equals the number.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ASquared.SymbolicMath;

namespace Melvorix.Modsim.ModsimModel
{
    public enum IterativeSolutionTechnique
    {
        None, ModifiedRordan, Weighted, Penalty, MaximizeMakeAvailableHydropower, LinearApproximation, LinearizationPlusLP, Relaxation
    }

    public class HydropowerUnit
    {
        public string Name;
        public Link[] FlowLinks = new Link[0];
        public double PowerFactor;
        /// <summary>Head used when the unit's links do not leave a reservoir.</summary>
        public double Head;
        public double PowerCapacityMW;
        internal Model model;

        /// <summary>Energy at the flows of the last hydro.Update().</summary>
        public double Energy { get; internal set; }
        public bool IsPump { get { return PowerFactor < 0; } }

        private Node Reservoir
        {
            get { Node n = FlowLinks.Length > 0 ? FlowLinks[0].from : null; return n != null && n.nodeType == NodeTypes.Reservoir ? n : null; }
        }

        internal double CurrentHead
        {
            get { Node r = Reservoir; return r == null ? Head : r.mnInfo.avg_elevation - r.mnInfo.tail_elevation; }
        }

        internal void Update()
        {
            Energy = PowerFactor * FlowLinks.Sum(l => l.mlInfo.flow) / model.ScaleFactor * CurrentHead;
        }

        public Symbol EnergySymbol()
        {
            double s = model.ScaleFactor;
            Symbol q = FlowSymbol(FlowLinks);
            Node r = Reservoir;
            if (r == null) return PowerFactor * Head * q;
            List<Link> outs = LinkList.Items(r.OutflowLinks).ToList(), ins = LinkList.Items(r.InflowLinks).ToList();
            double outflow = outs.Sum(l => l.mlInfo.flow) / s, inflow = ins.Sum(l => l.mlInfo.flow) / s;
            Symbol outSym = FlowSymbol(outs);
            Symbol netSym = ins.Count == 0 ? outSym : outSym - FlowSymbol(ins);
            Symbol head = r.ElevationFunction(outflow - inflow, s, false).Subs("q", netSym)
                        - r.TailwaterElevationFunction(outflow, s, model.mInfo.MonthIndex).Subs("q", outSym);
            return PowerFactor * q * head;
        }

        private static Symbol FlowSymbol(IEnumerable<Link> links)
        {
            Symbol sum = null;
            foreach (Link l in links) sum = sum == null ? new Symbol("q_" + l.number) : sum + new Symbol("q_" + l.number);
            return sum ?? new Symbol(0.0);
        }

        /// <summary>The units named in "a|b|c", in that order.</summary>
        public static HydropowerUnit[] GetHydroUnitsFromString(Model model, string names)
        {
            return names.Split('|').Select(n => n.Trim()).Where(n => n != "").Select(n =>
            {
                HydropowerUnit unit = Array.Find(model.hydro.HydroUnits, u => u.Name == n);
                if (unit == null) throw new ArgumentException("No hydropower unit named " + n);
                return unit;
            }).ToArray();
        }
    }

    public class HydropowerTarget
    {
        public string Name;
        public HydropowerUnit[] HydroUnits = new HydropowerUnit[0];
        /// <summary>Energy target (MWh) by [time step, 0].</summary>
        public double[,] EnergyTargets = new double[0, 1];
        public double UpReserveCapacityMW, DownReserveCapacityMW;
        internal Model model;

        public double PowerCapacityMW { get { return HydroUnits.Sum(u => u.PowerCapacityMW); } }
        public Link[] FlowLinks { get { return HydroUnits.SelectMany(u => u.FlowLinks).ToArray(); } }
        public double Energy { get { return HydroUnits.Sum(u => u.Energy); } }
        public bool HasOnlyPumps { get { return HydroUnits.All(u => u.IsPump); } }
        public bool HasOnlyTurbines { get { return HydroUnits.All(u => !u.IsPump); } }

        /// <summary>The target of the current time step.</summary>
        public double EnergyTarget
        {
            get { return EnergyTargets.GetLength(0) == 0 ? 0.0 : EnergyTargets[Step, 0]; }
            set { EnergyTargets[Step, 0] = value; }
        }
        private int Step { get { return Math.Min(model.mInfo.CurrentModelTimeStepIndex, EnergyTargets.GetLength(0) - 1); } }

        public Symbol EnergySymbol()
        {
            Symbol sum = new Symbol(0.0);
            foreach (HydropowerUnit u in HydroUnits) sum += u.EnergySymbol();
            return sum;
        }
    }

    /// <summary>The model's hydropower controller (Model.hydro).</summary>
    public class HydropowerController
    {
        private readonly Model _model;
        private IterativeSolutionTechnique _technique = IterativeSolutionTechnique.None;
        internal readonly List<HydropowerUnit> units = new List<HydropowerUnit>();
        internal readonly List<HydropowerTarget> targets = new List<HydropowerTarget>();

        /// <summary>When false and no iteration handler is attached, a time step takes one iteration.</summary>
        public bool IsActive;

        public HydropowerController(Model model) { _model = model; }

        public HydropowerUnit[] HydroUnits { get { return units.ToArray(); } }
        public HydropowerTarget[] HydroTargets { get { return targets.ToArray(); } }

        /// <summary>
        /// Any technique but None splits each unit flow link L (A → B) into L (A → a new node) followed by two
        /// parallel artificial links to B: hydroControl, whose upper bound is set each iteration to the flow
        /// that meets the energy target, and hydroAdditional for flow beyond it.
        /// </summary>
        public IterativeSolutionTechnique IterativeTechnique
        {
            get { return _technique; }
            set { _technique = value; if (value != IterativeSolutionTechnique.None) AddControlLinks(); }
        }

        public HydropowerTarget GetHydroTarget(string name) { return targets.Find(t => t.Name == name); }

        /// <summary>Recomputes node states and unit energies from the current link flows.</summary>
        public void Update()
        {
            _model.UpdateStates();
            foreach (HydropowerUnit u in units) u.Update();
        }

        /// <summary>Control links get cost −weight, additional links +weight (integer, at least 1).</summary>
        public void SetHydroLinkCosts(double weight)
        {
            long cost = Math.Max(1L, (long)Math.Round(weight));
            foreach (Link l in units.SelectMany(u => u.FlowLinks).Where(l => l.mlInfo.hydroControl != null))
            {
                l.mlInfo.hydroControl.mlInfo.cost = -cost;
                l.mlInfo.hydroAdditional.mlInfo.cost = cost;
            }
        }

        private void AddControlLinks()
        {
            foreach (Link l in units.SelectMany(u => u.FlowLinks).Where(l => l.mlInfo.hydroControl == null).ToList())
            {
                Node node = _model.AddNode(l.name + "_Hydro", NodeTypes.NonStorage);
                node.isArtificial = true;
                Node to = l.to;
                _model.SetLinkTo(l, node);
                l.mlInfo.hydroControl = _model.AddLink(l.name + "_Control", node, to);
                l.mlInfo.hydroAdditional = _model.AddLink(l.name + "_Additional", node, to);
                foreach (Link a in new[] { l.mlInfo.hydroControl, l.mlInfo.hydroAdditional })
                {
                    a.mlInfo.isArtificial = true;
                    a.mlInfo.hi = l.mlInfo.hi;
                }
            }
        }

        /// <summary>Upper bound of each control link: the flow that meets the unit's share of its target at the current head.</summary>
        internal void SetControlBounds()
        {
            Update();
            foreach (HydropowerTarget t in targets)
                foreach (HydropowerUnit u in t.HydroUnits)
                {
                    double perFlow = u.PowerFactor * u.CurrentHead;
                    double q = perFlow == 0 ? 0 : t.EnergyTarget / t.HydroUnits.Length / perFlow / u.FlowLinks.Length;
                    foreach (Link l in u.FlowLinks.Where(l => l.mlInfo.hydroControl != null))
                        l.mlInfo.hydroControl.mlInfo.hi = Math.Max(0, Math.Min(l.mlInfo.hi, _model.Scaled(q)));
                }
        }
    }

    /// <summary>Energy of hydropower units as Symbols in the link-flow variables.</summary>
    public class HydroCalculator
    {
        private readonly Model _model;
        public HydropowerUnit[] Units { get; private set; }

        public HydroCalculator(Model model, HydropowerUnit[] units) { _model = model; Units = units; }
        public void Initialize() { _model.hydro.Update(); }
        public Symbol Energy(int i) { return Units[i].EnergySymbol(); }
    }

    /// <summary>Energy of hydropower targets and their distance to the targets as Symbols in the link-flow variables.</summary>
    public class HydroTargetCalculator
    {
        private readonly Model _model;
        private readonly HydropowerTarget[] _targets;

        public HydroTargetCalculator(Model model, HydropowerTarget[] targets) { _model = model; _targets = targets; }
        public void Initialize() { _model.hydro.Update(); }
        public Symbol Energy(int i) { return _targets[i].EnergySymbol(); }
        public Symbol EnergyDiff(int i) { return Energy(i) - _targets[i].EnergyTarget; }
        public Symbol TotalSqrEnergyDiff() { return TotalSqrEnergyDiff(_targets.Select(t => t.EnergyTarget).ToArray()); }

        /// <summary>Σ (energy_i − targets[i])².</summary>
        public Symbol TotalSqrEnergyDiff(double[] targets)
        {
            Symbol sum = new Symbol(0.0);
            for (int i = 0; i < _targets.Length; i++) sum += (Energy(i) - targets[i]) ^ 2.0;
            return sum;
        }
    }

    public static class HydroTargetUpdater
    {
        /// <summary>
        /// Reads a power file: one line a time step, "value" or "date value" (space, tab or comma between);
        /// '#' starts a comment. The value of step i is in column 1 of row i of the series.
        /// </summary>
        public static TimeSeries ReadPowerFile(string file, Model model)
        {
            List<double> values = new List<double>();
            foreach (string raw in File.ReadAllLines(file))
            {
                string[] parts = raw.Split('#')[0].Split(new[] { ' ', '\t', ',' }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length > 0) values.Add(double.Parse(parts[parts.Length - 1], System.Globalization.CultureInfo.InvariantCulture));
            }
            TimeSeries ts = new TimeSeries();
            ts.SetValues(model, values);
            return ts;
        }

        /// <summary>Σ of the targets' energy targets (target true) or energies, of absolute values when takeAbsolute.</summary>
        public static double SumEnergy(HydropowerTarget[] targets, bool target, bool takeAbsolute)
        {
            return targets.Sum(t => { double e = target ? t.EnergyTarget : t.Energy; return takeAbsolute ? Math.Abs(e) : e; });
        }

        /// <summary>Σ (energy − energy target), of absolute values when takeAbsolute.</summary>
        public static double SumEnergyDiff(HydropowerTarget[] targets, bool takeAbsolute)
        {
            return targets.Sum(t => { double d = t.Energy - t.EnergyTarget; return takeAbsolute ? Math.Abs(d) : d; });
        }
    }
}
