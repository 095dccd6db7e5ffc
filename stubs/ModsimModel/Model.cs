// Stand-in for the network model's core (the engine itself cannot be had): the network Model with its
// nodes, links, time series, flow units and time steps, holding only what the project's code calls.
// Flows, bounds and storages are kept as integers scaled by Model.ScaleFactor (real value × ScaleFactor);
// the solver is in Modsim.cs, hydropower in Hydropower.cs, the file format in ModsimIO.cs.
using System;
using System.Collections.Generic;
using System.Data;
using ASquared.SymbolicMath;

namespace Melvorix.Modsim.ModsimModel
{
    public class MessageEventArgs : EventArgs
    {
        public MessageEventArgs() { }
        public MessageEventArgs(string message) { Message = message; }
        public string Message { get; set; }
    }

    /// <summary>State of the run: the current time step, its first day, and the iteration within it.</summary>
    public class ModelInfo
    {
        public int CurrentModelTimeStepIndex;
        public DateTime CurrentBegOfPeriodDate;
        /// <summary>Starts again at 0 in every time step.</summary>
        public int Iteration;
        /// <summary>0 for January … 11 for December.</summary>
        public int MonthIndex;
        /// <summary>Set by an event handler to end the iterations of the current time step.</summary>
        public bool convgHydro;
    }

    public class Model
    {
        public delegate void OnMessageDelegate(string message);
        public delegate void OnModsimErrorDelegate(string message);
        public event OnMessageDelegate OnMessage;
        public event OnModsimErrorDelegate OnModsimError;
        /// <summary>Fired once before the first time step.</summary>
        public event EventHandler Compliant_Init;
        /// <summary>Fired at the bottom of every iteration, after the network solve set the flows.</summary>
        public event EventHandler Compliant_Converged;
        /// <summary>Fired when a time step is done.</summary>
        public event EventHandler Compliant_ConvergedFinal;

        public string fname = "";
        public int maxit = 20;
        public double ScaleFactor = 1.0;
        public ModsimUnits FlowUnits = new ModsimUnits("cfs");
        public ModsimUserDefinedTimeStep timeStep = new ModsimUserDefinedTimeStep(ModsimRunTimeStep.Monthly);
        public DateTime TimeStepStart = new DateTime(2000, 1, 1);
        public int NumberOfTimeSteps = 1;
        public ModelInfo mInfo = new ModelInfo();
        public HydropowerController hydro;

        private readonly List<Node> _nodes = new List<Node>();
        private readonly List<Link> _links = new List<Link>();

        public Model() { hydro = new HydropowerController(this); }

        public Node[] Nodes_All { get { return _nodes.ToArray(); } }
        /// <summary>In link-number order: Links_All[i].number is i + 1.</summary>
        public Link[] Links_All { get { return _links.ToArray(); } }

        public Node FindNode(string name) { return _nodes.Find(n => n.name == name); }
        public Link FindLink(string name) { return _links.Find(l => l.name == name); }

        public Node AddNode(string name, NodeTypes type)
        {
            Node node = new Node { name = name, number = _nodes.Count + 1, nodeType = type, model = this };
            _nodes.Add(node);
            return node;
        }

        public Link AddLink(string name, Node from, Node to)
        {
            Link link = new Link { name = name, number = _links.Count + 1, from = from };
            from.OutflowLinks = LinkList.Append(from.OutflowLinks, link);
            _links.Add(link);
            SetLinkTo(link, to);
            return link;
        }

        internal void SetLinkTo(Link link, Node to)
        {
            if (link.to != null) link.to.InflowLinks = LinkList.Remove(link.to.InflowLinks, link);
            link.to = to;
            to.InflowLinks = LinkList.Append(to.InflowLinks, link);
        }

        /// <summary>First day of time step i.</summary>
        public DateTime StepDate(int i)
        {
            DateTime d = TimeStepStart;
            for (int k = 0; k < i; k++) d = timeStep.IncrementDate(d);
            return d;
        }

        internal long Scaled(double value) { return (long)Math.Round(value * ScaleFactor); }

        public void FireOnError(string message)
        {
            OnModsimErrorDelegate handler = OnModsimError;
            if (handler != null) handler(message);
        }
        internal void FireOnMessage(string message)
        {
            OnMessageDelegate handler = OnMessage;
            if (handler != null) handler(message);
        }
        internal bool HasIterationHandlers { get { return Compliant_Converged != null; } }
        internal void FireInit() { Fire(Compliant_Init); }
        internal void FireConverged() { Fire(Compliant_Converged); }
        internal void FireConvergedFinal() { Fire(Compliant_ConvergedFinal); }
        private void Fire(EventHandler handler) { if (handler != null) handler(this, EventArgs.Empty); }

        /// <summary>
        /// Node states of the current time step from the link flows as they stand: reservoir end storage
        /// by mass balance, its average and tailwater elevations, demand shortages.
        /// </summary>
        internal void UpdateStates()
        {
            int t = mInfo.CurrentModelTimeStepIndex;
            foreach (Node n in _nodes)
            {
                long inSum = LinkList.Sum(n.InflowLinks), outSum = LinkList.Sum(n.OutflowLinks);
                long inflow = Scaled(n.m.inflow.getValue(t));
                n.mnInfo.link_inflow = inSum;
                n.mnInfo.total_inflow = inflow + inSum;
                if (n.nodeType == NodeTypes.Reservoir)
                {
                    n.mnInfo.end_storage = Math.Max(0, n.mnInfo.start_storage + inflow + inSum - outSum);
                    double slope;
                    n.mnInfo.avg_elevation = Node.Interpolate(n.m.elevVolumes, n.m.elevations, (n.mnInfo.start_storage + n.mnInfo.end_storage) / 2.0 / ScaleFactor, out slope);
                    n.mnInfo.tail_elevation = Node.Interpolate(n.m.tailFlows, n.m.tailElevations, outSum / ScaleFactor, out slope);
                }
                else if (n.nodeType == NodeTypes.Demand)
                {
                    n.mnInfo.demand = Scaled(n.m.demand.getValue(t));
                    n.mnInfo.shortage = n.mnInfo.demand - Math.Min(n.mnInfo.demand, Math.Max(0, inflow + inSum - outSum));
                }
            }
        }
    }

    /// <summary>Input data of a node (real units, as in the network file).</summary>
    public class NodeData
    {
        public TimeSeries inflow = new TimeSeries();
        public TimeSeries demand = new TimeSeries();
        /// <summary>Reservoir target storage per time step; empty means the maximum volume.</summary>
        public TimeSeries target = new TimeSeries();
        /// <summary>Demand or storage-target priority: lower numbers are served first.</summary>
        public int priority = 50;
        public double starting_volume, min_volume, max_volume = -1;
        public double[] elevVolumes = new double[0], elevations = new double[0];
        public double[] tailFlows = new double[0], tailElevations = new double[0];
    }

    /// <summary>Run state of a node in the current time step (storages and flows scaled).</summary>
    public class NodeInfo
    {
        public long start_storage, end_storage, demand, shortage, link_inflow, total_inflow;
        public double avg_elevation, tail_elevation;
    }

    public class Node
    {
        public string name;
        public int number;
        public NodeTypes nodeType;
        public LinkList InflowLinks, OutflowLinks;
        public NodeData m = new NodeData();
        public NodeInfo mnInfo = new NodeInfo();
        internal Model model;
        internal bool isArtificial;

        /// <summary>
        /// Forebay elevation as a Symbol in "q", the net link outflow (real units, outflows minus inflows),
        /// linearized at q = netOutflow: storage S(q) = start + k·(inflow − q), with k = ½ for the average
        /// storage of the step or 1 for its end, and the elevation read off the node's volume–elevation curve.
        /// </summary>
        public Symbol ElevationFunction(double netOutflow, double scaleFactor, bool endOfPeriod)
        {
            double k = endOfPeriod ? 1.0 : 0.5, slope;
            double s = mnInfo.start_storage / scaleFactor + k * (m.inflow.getValue(model.mInfo.CurrentModelTimeStepIndex) - netOutflow);
            double e = Interpolate(m.elevVolumes, m.elevations, s, out slope);
            return e - slope * k * (new Symbol("q") - netOutflow);
        }

        /// <summary>Tailwater elevation as a Symbol in "q", the outflow (real units), linearized at q = outflow.
        /// One curve serves every month.</summary>
        public Symbol TailwaterElevationFunction(double outflow, double scaleFactor, int monthIndex)
        {
            double slope;
            double e = Interpolate(m.tailFlows, m.tailElevations, outflow, out slope);
            return e + slope * (new Symbol("q") - outflow);
        }

        /// <summary>Piecewise linear y(x), extended past the ends by the end segments; 0 without points.</summary>
        internal static double Interpolate(double[] xs, double[] ys, double x, out double slope)
        {
            slope = 0;
            if (xs.Length == 0) return 0;
            if (xs.Length == 1) return ys[0];
            int i = 1;
            while (i < xs.Length - 1 && x > xs[i]) i++;
            slope = (ys[i] - ys[i - 1]) / (xs[i] - xs[i - 1]);
            return ys[i - 1] + slope * (x - xs[i - 1]);
        }
    }

    public class LinkData
    {
        public double loss_coef = 0;
        public double[] lagfactors = { 1.0 };
    }

    /// <summary>Bounds, cost and flow of a link; flow, lo and hi are scaled integers.</summary>
    public class LinkInfo
    {
        public long flow, lo, hi = Link.DefaultHi, cost;
        public bool isArtificial;
        public Link hydroControl, hydroAdditional;
        public Link[] hydroSpillLinks;
    }

    public class Link
    {
        /// <summary>The upper bound of a link given none ("unbounded"), in scaled units.</summary>
        public const long DefaultHi = 99999999;
        public string name;
        public int number;
        public Node from, to;
        public LinkData m = new LinkData();
        public LinkInfo mlInfo = new LinkInfo();
    }

    /// <summary>Singly linked list of links.</summary>
    public class LinkList
    {
        public Link link;
        public LinkList next;

        internal static LinkList Append(LinkList head, Link link)
        {
            LinkList item = new LinkList { link = link };
            if (head == null) return item;
            LinkList last = head;
            while (last.next != null) last = last.next;
            last.next = item;
            return head;
        }
        internal static LinkList Remove(LinkList head, Link link)
        {
            if (head == null) return null;
            if (head.link == link) return head.next;
            head.next = Remove(head.next, link);
            return head;
        }
        internal static long Sum(LinkList list)
        {
            long sum = 0;
            for (; list != null; list = list.next) sum += list.link.mlInfo.flow;
            return sum;
        }
        internal static IEnumerable<Link> Items(LinkList list)
        {
            for (; list != null; list = list.next) yield return list.link;
        }
    }

    /// <summary>Values by time step: dataTable has the columns Date (DateTime) and Value (double), one row a step.</summary>
    public class TimeSeries
    {
        public DataTable dataTable;

        public TimeSeries()
        {
            dataTable = new DataTable("TimeSeries");
            dataTable.Columns.Add("Date", typeof(DateTime));
            dataTable.Columns.Add("Value", typeof(double));
        }

        /// <summary>The value of time step i; past the last row the last value holds; 0 when empty.</summary>
        public double getValue(int i)
        {
            int n = dataTable.Rows.Count;
            return n == 0 ? 0.0 : (double)dataTable.Rows[Math.Min(i, n - 1)][1];
        }

        public void Scale(double factor)
        {
            foreach (DataRow row in dataTable.Rows) row[1] = (double)row[1] * factor;
        }

        internal void SetValues(Model model, IList<double> values)
        {
            dataTable.Rows.Clear();
            for (int i = 0; i < values.Count; i++) dataTable.Rows.Add(model.StepDate(i), values[i]);
        }
    }

    /// <summary>Flow rate units: cfs, kcfs, cms, AF/day and AF/month (a month of 30.4375 days).</summary>
    public class ModsimUnits
    {
        private static readonly Dictionary<string, double> CfsPerUnit = new Dictionary<string, double>(StringComparer.OrdinalIgnoreCase)
        {
            { "cfs", 1.0 }, { "kcfs", 1000.0 }, { "cms", 35.3146667 }, { "AF/day", 43560.0 / 86400.0 }, { "AF/month", 43560.0 / 86400.0 / 30.4375 }
        };
        public readonly string Name;

        public ModsimUnits(string name)
        {
            if (!CfsPerUnit.ContainsKey(name)) throw new ArgumentException("Unknown flow units: " + name);
            Name = name;
        }

        /// <summary>The value given in the units from, in these units.</summary>
        public double ConvertFrom(double value, ModsimUnits from)
        {
            return value * CfsPerUnit[from.Name] / CfsPerUnit[Name];
        }

        public override string ToString() { return Name; }
    }

    /// <summary>The length of a time step of the kind ModsimRunTimeStep names.</summary>
    public class ModsimUserDefinedTimeStep
    {
        public readonly ModsimRunTimeStep TSType;

        public ModsimUserDefinedTimeStep(ModsimRunTimeStep type) { TSType = type; }

        /// <summary>The first day of the next step.</summary>
        public DateTime IncrementDate(DateTime date)
        {
            switch (TSType)
            {
                case ModsimRunTimeStep.Monthly: return date.AddMonths(1);
                case ModsimRunTimeStep.Weekly: return date.AddDays(7);
                case ModsimRunTimeStep.TenDays: return date.AddDays(10);
                case ModsimRunTimeStep.FiveDays: return date.AddDays(5);
                default: return date.AddDays(1);
            }
        }

        public TimeSpan ToTimeSpan(DateTime start) { return IncrementDate(start) - start; }
    }
}
