/*
 * Runs each job of the Modsim optimization tester end to end: J1 and J6 start its assembly as a
 * child process fed through redirected standard input, and the others call its list classes,
 * tester or analysis directly. Every test writes its scenario file into a fresh temporary folder
 * from NewDir, with tab-separated lines pointing at the shared network and data files under Data.
 * It then checks what the job leaves there: network copies, OUTPUT.mdb databases read through
 * SQLite, and CSV files parsed by Rows.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Melvorix.Modsim.ModsimIO;
using Melvorix.Modsim.ModsimModel;
using Mono.Data.Sqlite;
using Xunit;

namespace Melvorix.Modsim.ModsimOptimization.Tests
{
    /// <summary>
    /// One test a job of 004's programs, on the Grand Coulee test data of the iwpm.optimization tests
    /// (tests/iwpmoptimization.Tests/data).
    /// </summary>
    public class JobTests
    {
        /// <summary>
        /// CodeBase is a file URI, so it is turned into a local path first; from an assembly folder
        /// such as bin/Debug, the three parent steps reach the tests folder that holds the other
        /// project's data. The trailing slash lets file names be appended by plain concatenation.
        /// </summary>
        static readonly string Data = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(new Uri(typeof(JobTests).Assembly.CodeBase).LocalPath),
            "..", "..", "..", "iwpmoptimization.Tests", "data")) + "/";
        static readonly string Xy = Data + "gcl.xy";
        static readonly string Exe = typeof(ModsimOptimizationTester).Assembly.Location;

        static string NewDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "modsimopt-" + Guid.NewGuid().ToString("N")) + "/";
            Directory.CreateDirectory(dir);
            return dir;
        }

        static string Write(string file, params string[] lines)
        {
            File.WriteAllLines(file, lines);
            return file;
        }

        static string Hscen(string name, string dir)
        {
            // Fields are tab-separated: the scenario name, then 1, 0.001 and 20, the shared
            // network file and the output folder; J1 appends an import file as a further field.
            return name + "\t1\t0.001\t20\t" + Xy + "\t" + dir;
        }

        /// <summary>Runs the tester as its user does, with the given console input; returns what it printed.</summary>
        static string RunTester(string input, params string[] args)
        {
            ProcessStartInfo info = new ProcessStartInfo(Exe, string.Join(" ", args.Select(a => "\"" + a + "\"")))
            { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
            using (Process p = Process.Start(info))
            {
                p.StandardInput.Write(input);
                // Closing standard input lets a read past the given text see end of input instead
                // of waiting, and reading all output before WaitForExit keeps a full pipe from
                // stalling the child while the test waits.
                p.StandardInput.Close();
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        static string[][] Rows(string csv)
        {
            return File.ReadAllLines(csv).Skip(1).Select(l => l.Split(',')).ToArray();
        }

        /// <summary>Grand Coulee's spill of the second step in an output database.</summary>
        static double Spill(string mdb)
        {
            using (SqliteConnection conn = new SqliteConnection("Data Source=" + mdb))
            {
                conn.Open();
                // TSIndex counts steps from 0, so 1 selects the second step; ExecuteScalar returns
                // the first column of the first matching row.
                return Convert.ToDouble(new SqliteCommand("SELECT o.Flow FROM LinksOutput o JOIN LinksInfo l ON l.LNumber = o.LNumber " +
                    "WHERE l.LName = 'GCL_Spill' AND o.TSIndex = 1", conn).ExecuteScalar());
            }
        }

        [Fact]
        public void J1_HydroScenarioFile_SolvesEachLineIntoItsCopyAndOutput()
        {
            string dir = NewDir();
            string file = Write(dir + "runs.hscen", Hscen("Base", dir), Hscen("Dry", dir) + "\t" + Data + "gcl_import.txt");

            string output = RunTester("", file);

            Assert.Contains("Running the networks", output);
            // Copies are named from the network file's base name and the scenario name, so Dry
            // gives gcl_Dry.xy and gcl_DryOUTPUT.mdb; only Dry's line carries the import file.
            Assert.Contains("inflow=70000", File.ReadAllText(dir + "gcl_Dry.xy"));
            Assert.True(File.Exists(dir + "gcl_BaseOUTPUT.mdb") && File.Exists(dir + "gcl_DryOUTPUT.mdb"), output);
        }

        [Fact]
        public void J2_TdgScenarios_PenaltyCutsTheSpillWhenTheThresholdIsCrossed()
        {
            string dir = NewDir();
            string common = "\t" + Data + "tdg_weights.csv\t" + Data + "tdg_data.csv\t";
            // Narrow differs from wide in its range and the next field, [100,108] with 1000000
            // against [100,130] with 1, and it ends in an empty field after a trailing tab yet is
            // still kept; the backslash line is a comment.
            GrandCouleeTDGList list = GrandCouleeTDGList.FromFile(Write(dir + "runs.gctdg", "\\ comment",
                Xy + "\t" + dir + "wide.xy" + common + "[100,130]\t1\t1\t1\t0.001\t20",
                Xy + "\t" + dir + "short.xy" + common + "[100,130]\t1",
                Xy + "\t" + dir + "narrow.xy" + common + "[100,108]\t1000000\t1\t1\t0.001\t20\t"));

            list.SolveAll();

            // The short line is dropped.
            Assert.Equal(2, list.Count);
            Assert.False(list.ErrorOccurred);
            Assert.Equal(2, Rows(dir + "narrow_log.csv").Length);
            double wide = Spill(dir + "wideOUTPUT.mdb"), narrow = Spill(dir + "narrowOUTPUT.mdb");
            // Under the narrow range with the large factor, the second-step spill must fall below
            // half of the wide run's; the message shows both values.
            Assert.True(narrow < wide / 2, narrow + " vs " + wide);
            Assert.True(File.Exists(dir + "narrow_log_CGM.txt") && File.Exists(dir + "narrow_debug.csv"));
            // SolveAll ran in this process, so the scenario log is the one named by this process
            // id beside the tester's assembly, listing the kept scenarios in file order after the
            // header.
            string scenarioLog = Path.GetDirectoryName(Exe) + "/Scenario_Log_" + Process.GetCurrentProcess().Id + ".csv";
            Assert.Equal(new[] { "Name", "wide", "narrow" }, File.ReadAllLines(scenarioLog).Select(l => l.Split(',')[0]));
        }

        [Fact]
        public void J3_TwoBusScenarios_WritePowerRowsWithBusDeviations()
        {
            string dir = NewDir();
            GrandCouleeTestBusList list = GrandCouleeTestBusList.FromFile(Write(dir + "runs.gc2bus",
                "TwoBus\t" + Xy + "\t" + dir + "bus.xy\t" + Data + "left_power.txt\t" + Data + "right_power.txt\t1\t500"));

            list.SolveAll();

            Assert.Contains(",Swing Pus Power (MW),", File.ReadLines(dir + "bus_power.csv").First());
            string[][] rows = Rows(dir + "bus_power.csv");
            Assert.Equal(2, rows.Length);
            Assert.All(rows, r => Assert.Equal(14, r.Length));
            Assert.Equal(new[] { "-400", "300", "0", "500" }, rows[1].Skip(9).Take(4));
            Assert.True(File.Exists(dir + "bus_CGM.txt"));
        }

        [Fact]
        public void J4_WindScenarios_ScaleTheDeviationsIntoTheLoad()
        {
            string dir = NewDir();
            GrandCouleeTestBusWindList list = GrandCouleeTestBusWindList.FromFile(Write(dir + "runs.gcwind",
                "Wind\t" + Xy + "\t" + dir + "wind.xy\t" + Data + "left_power.txt\t1\t500\t1.5"));

            list.SolveAll();

            Assert.False(list.ErrorOccurred);
            string[][] rows = Rows(dir + "wind_power.csv");
            Assert.Equal(2, rows.Length);
            // Every row's column 13 must stay within the 500 given on the scenario line, with 1e-6
            // of slack for rounding.
            Assert.Equal("900", rows[0][9]);
            // Total load: the scaled deviation plus the original targets (16500 + 36000 - 2000 + 1000).
            Assert.Equal(900 + 51500.0, double.Parse(rows[0][14]), 6);
            Assert.All(rows, r => Assert.True(Math.Abs(double.Parse(r[13])) <= 500 + 1e-6, r[13]));
        }

        [Fact]
        public void J5_ThreeScenariosOverTwoProcesses_ChunksOf1And2InTheSameLineFormEachSolvedByAChild()
        {
            string dir = NewDir();
            string[] lines = new[] { "a", "b", "c" }.Select(n => n + "\t" + Xy + "\t" + dir + n + ".xy\t" + Data + "left_power.txt\t" + Data + "right_power.txt\t1\t500").ToArray();
            string file = Write(dir + "runs.gc2bus", lines);

            // Three lines over two processes: each chunk gets 3 / 2 = 1 line and the last also
            // takes the remainder, so runs_1 holds one line and runs_2 two, with no header line in
            // gc2bus chunks.
            new ModsimOptimizationTester(file, 2, ModsimOptimizationTestOption.GrandCouleeTestBus).Run();

            // The chunks hold the lines as GrandCouleeTestBus.ToString writes them back.
            Assert.Equal(new[] { lines.Take(1), lines.Skip(1) }, new[] { 1, 2 }.Select(i => File.ReadAllLines(dir + "runs_" + i + ".gc2bus")));
            // The children may still be solving when Run returns, so the test polls every 200 ms
            // for up to 90 s until all three databases appear.
            DateTime end = DateTime.Now.AddSeconds(90);
            while (Directory.GetFiles(dir, "*OUTPUT.mdb").Length < 3 && DateTime.Now < end) Thread.Sleep(200);
            Assert.Equal(3, Directory.GetFiles(dir, "*OUTPUT.mdb").Length);
        }

        [Fact]
        public void J6_AsksUntilQuit_AndAWrongExtensionListsTheAcceptedOnes()
        {
            string dir = NewDir();
            string prompt = "Please specify an existing scenarios file path (q-quit):";

            // The missing path is rejected and asked for again, then an uppercase Q quits, so the
            // prompt is printed exactly twice.
            string asked = RunTester(dir + "missing.hscen\nQ\n");
            string wrong = RunTester("", Write(dir + "runs.txt", Hscen("A", dir)));

            Assert.Equal(2, asked.Split(new[] { prompt }, StringSplitOptions.None).Length - 1);
            Assert.Contains("one of the following extensions:\n\t.hscen\n\t.gctdg\n\t.gc2bus\n\t.gcwind\n", wrong.Replace("\r", ""));
            Assert.DoesNotContain("Reading scenarios list.", wrong);
        }

        [Fact]
        public void J7_AnalyzeHydroOutput_WritesARowPerOutputDatabaseOfTheFolder()
        {
            string dir = NewDir();
            foreach (string name in new[] { "a.xy", "b.xy" })
            {
                Model model = new Model();
                XYFileReader.Read(model, Xy);
                // Setting fname before RunSolver sends the output database into the fresh folder
                // under the copy's name, giving aOUTPUT.mdb and bOUTPUT.mdb.
                model.fname = dir + name;
                ModsimModel.Modsim.RunSolver(model);
            }

            // The argument names a file that does not exist inside the folder; the analysis still
            // covers that folder's databases and writes analysis.csv there.
            AnalyzeHydroOutput.Main(new[] { dir + "any" });

            string[] rows = File.ReadAllLines(dir + "analysis.csv");
            Assert.Equal("Name,N,Bias,MAE,RMSE,R,NSE", rows[0]);
            Assert.Equal(new[] { "aOUTPUT.mdb", "bOUTPUT.mdb" }, rows.Skip(1).Select(r => r.Split(',')[0]).OrderBy(n => n));
            // The folder itself, given relative to the current directory and without a trailing
            // separator, is analyzed as the same folder.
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
    }
}
