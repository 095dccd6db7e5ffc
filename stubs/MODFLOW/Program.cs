// Stand-in for the MODFLOW groundwater program (MODFLOW-2000 as the controller runs it): a plain
// per-cell groundwater balance, not a flow model. Usage: MODFLOW <folder>\<model>.nam (the folder
// and file name give the model base B; the extension is not read). It reads
//   B.dis  grid: the first line NLAY NROW NCOL NPER ..., a LAYCBD line, then DELR and DELC as
//          "CONSTANT value" records (cell width and height, length units)
//   B.rch  recharge as MODFLOWInputs.BuildRchFile writes it: a header line, then per stress period a
//          "timestep=" line, the "INTERNAL ..." line and NROW lines of NCOL rates (length per day)
//   B.wel  wells as MODFLOWInputs.BuildWelFiles writes them: a header line, then per stress period a
//          count line and that many records "layer row column rate" (volume per day, pumping < 0)
//   B.riv  river cells (optional), MODFLOW's river file as MODFLOWUtil.MODFLOWRiverCells reads it:
//          "count unit", "count", then records "layer row column stage conductance bottom"
// and writes B.CCF, the compact cell-by-cell budget that MODFLOWUtil.MODFLOWReadFlowData6 reads: per
// stress period the records STORAGE (3-D array), WELLS (list), RIVER LEAKAGE (list) and RECHARGE
// (layer-indicator array), each with the header KSTP KPER TEXT NCOL NROW -NLAY ITYPE DELT PERTIM
// TOTIM (times are not simulated and written as 0).
// The balance, steady within each stress period, on volume rates (volume per day):
//   net(row, col) = rate × DELR × DELC (RECHARGE, layer 1) + the cell's well rates (WELLS)
//   The net water of every cell moves to the nearest river cell (fewest row + column steps, the first
//   listed on a tie) and leaves the aquifer there as RIVER LEAKAGE = −(water gathered). When more is
//   pumped than recharged (gathered < 0) the river gives at most conductance × (stage − bottom) and
//   the rest is taken from STORAGE at the river cell. With no river cells the net water of each cell
//   goes into STORAGE (= −net: MODFLOW counts water released from storage as positive).
//   Lateral flow between cells is not written (the controller does not read it).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace MODFLOW
{
    public static class Program
    {
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.Error.WriteLine("usage: MODFLOW <folder>/<model>.nam");
                return 2;
            }
            try
            {
                string b = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(args[0])), Path.GetFileNameWithoutExtension(args[0]));
                int periods = Run(b);
                Console.WriteLine("MODFLOW stand-in: " + periods + " stress periods, budget written to " + b + ".CCF");
                return 0;
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("MODFLOW stand-in: " + e.Message);
                return 1;
            }
        }

        private class RiverCell { public int Layer, Row, Col; public double Stage, Cond, Bottom; }

        /// <summary>Reads the model files of base b, writes b.CCF and returns the number of stress periods.</summary>
        public static int Run(string b)
        {
            string[] dis = Lines(b + ".dis").ToArray();
            int[] size = dis[0].Split((char[])null, StringSplitOptions.RemoveEmptyEntries).Take(3).Select(int.Parse).ToArray();
            int nlay = size[0], nrow = size[1], ncol = size[2];
            double area = Constant(dis[2]) * Constant(dis[3]);
            List<double[,]> rch = ReadRecharge(b + ".rch", nrow, ncol);
            List<List<double[]>> wel = ReadWells(b + ".wel");
            List<RiverCell> riv = File.Exists(b + ".riv") ? ReadRivers(b + ".riv") : new List<RiverCell>();

            using (var w = new BinaryWriter(File.Create(b + ".CCF")))
            {
                for (int p = 1; p <= rch.Count; p++)
                {
                    var storage = new float[nlay * nrow * ncol];
                    var wells = new List<KeyValuePair<int, float>>();
                    var net = new double[nrow + 1, ncol + 1];
                    for (int r = 1; r <= nrow; r++)
                        for (int c = 1; c <= ncol; c++) net[r, c] = rch[p - 1][r, c] * area;
                    foreach (double[] rec in p <= wel.Count ? wel[p - 1] : new List<double[]>())
                    {
                        int l = (int)rec[0], r = (int)rec[1], c = (int)rec[2];
                        if (l < 1 || l > nlay || r < 1 || r > nrow || c < 1 || c > ncol) throw new InvalidDataException("well outside the grid: " + l + " " + r + " " + c);
                        wells.Add(new KeyValuePair<int, float>(Cell(l, r, c, nrow, ncol), (float)rec[3]));
                        net[r, c] += rec[3];
                    }

                    var gathered = new double[riv.Count];
                    for (int r = 1; r <= nrow; r++)
                        for (int c = 1; c <= ncol; c++)
                        {
                            int near = Nearest(riv, r, c);
                            if (near >= 0) gathered[near] += net[r, c];
                            else storage[Cell(1, r, c, nrow, ncol) - 1] -= (float)net[r, c];
                        }
                    var leakage = new List<KeyValuePair<int, float>>();
                    for (int i = 0; i < riv.Count; i++)
                    {
                        RiverCell rc = riv[i];
                        double leak = -gathered[i];
                        double bedLimit = rc.Cond * (rc.Stage - rc.Bottom);
                        if (leak > bedLimit)
                        {
                            storage[Cell(rc.Layer, rc.Row, rc.Col, nrow, ncol) - 1] += (float)(leak - bedLimit);
                            leak = bedLimit;
                        }
                        leakage.Add(new KeyValuePair<int, float>(Cell(rc.Layer, rc.Row, rc.Col, nrow, ncol), (float)leak));
                    }

                    Header(w, p, "STORAGE", ncol, nrow, nlay, 1);
                    foreach (float v in storage) w.Write(v);
                    Header(w, p, "WELLS", ncol, nrow, nlay, 2);
                    List(w, wells);
                    if (riv.Count > 0)
                    {
                        Header(w, p, "RIVER LEAKAGE", ncol, nrow, nlay, 2);
                        w.Write(leakage.Count); // the reader takes two integers before this list
                        List(w, leakage);
                    }
                    Header(w, p, "RECHARGE", ncol, nrow, nlay, 3);
                    for (int i = 0; i < nrow * ncol; i++) w.Write(1);
                    for (int r = 1; r <= nrow; r++)
                        for (int c = 1; c <= ncol; c++) w.Write((float)(rch[p - 1][r, c] * area));
                }
            }
            return rch.Count;
        }

        /// <summary>MODFLOW's cell number: (layer − 1) × NROW × NCOL + (row − 1) × NCOL + column.</summary>
        private static int Cell(int l, int r, int c, int nrow, int ncol) { return (l - 1) * nrow * ncol + (r - 1) * ncol + c; }

        private static int Nearest(List<RiverCell> riv, int r, int c)
        {
            int best = -1, dist = int.MaxValue;
            for (int i = 0; i < riv.Count; i++)
            {
                int d = Math.Abs(riv[i].Row - r) + Math.Abs(riv[i].Col - c);
                if (d < dist) { dist = d; best = i; }
            }
            return best;
        }

        private static void Header(BinaryWriter w, int kper, string text, int ncol, int nrow, int nlay, int itype)
        {
            w.Write(1);
            w.Write(kper);
            w.Write(Encoding.ASCII.GetBytes(text.PadLeft(16)));
            w.Write(ncol);
            w.Write(nrow);
            w.Write(-nlay);
            w.Write(itype);
            w.Write(0f);
            w.Write(0f);
            w.Write(0f);
        }

        private static void List(BinaryWriter w, List<KeyValuePair<int, float>> items)
        {
            w.Write(items.Count);
            foreach (var kv in items) { w.Write(kv.Key); w.Write(kv.Value); }
        }

        private static IEnumerable<string> Lines(string file)
        {
            return File.ReadAllLines(file).Where(l => l.Trim().Length > 0 && !l.TrimStart().StartsWith("#"));
        }

        private static string[] Tokens(string line) { return line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries); }

        private static double Constant(string line)
        {
            string[] t = Tokens(line);
            if (t.Length < 2 || !t[0].Equals("CONSTANT", StringComparison.OrdinalIgnoreCase)) throw new InvalidDataException("DELR and DELC must be CONSTANT records: " + line);
            return double.Parse(t[1], Inv);
        }

        private static List<double[,]> ReadRecharge(string file, int nrow, int ncol)
        {
            var periods = new List<double[,]>();
            string[] lines = Lines(file).ToArray();
            for (int i = 1; i < lines.Length; i++)
            {
                if (!lines[i].Contains("timestep=")) continue;
                if (!lines[i + 1].TrimStart().StartsWith("INTERNAL")) throw new InvalidDataException(file + ": INTERNAL expected after " + lines[i].Trim());
                var a = new double[nrow + 1, ncol + 1];
                for (int r = 1; r <= nrow; r++)
                {
                    string[] t = Tokens(lines[i + 1 + r]);
                    if (t.Length != ncol) throw new InvalidDataException(file + ": " + ncol + " values expected in row " + r + " of " + lines[i].Trim());
                    for (int c = 1; c <= ncol; c++) a[r, c] = double.Parse(t[c - 1], NumberStyles.Float, Inv);
                }
                periods.Add(a);
                i += 1 + nrow;
            }
            return periods;
        }

        private static List<List<double[]>> ReadWells(string file)
        {
            var periods = new List<List<double[]>>();
            if (!File.Exists(file)) return periods;
            string[] lines = File.ReadAllLines(file).Skip(1).Where(l => l.Trim().Length > 0).ToArray();
            for (int i = 0; i < lines.Length; )
            {
                int n = int.Parse(Tokens(lines[i])[0], Inv);
                periods.Add(lines.Skip(i + 1).Take(n).Select(l => Tokens(l).Take(4).Select(t => double.Parse(t, Inv)).ToArray()).ToList());
                i += 1 + n;
            }
            return periods;
        }

        private static List<RiverCell> ReadRivers(string file)
        {
            string[] lines = Lines(file).ToArray();
            int n = int.Parse(Tokens(lines[1])[0], Inv);
            return lines.Skip(2).Take(n).Select(l => Tokens(l).Select(t => double.Parse(t, Inv)).ToArray())
                .Select(v => new RiverCell { Layer = (int)v[0], Row = (int)v[1], Col = (int)v[2], Stage = v[3], Cond = v[4], Bottom = v[5] }).ToList();
        }
    }
}
