/*
 * Reads a scenario list whose type follows from the file's extension, then solves it in this
 * process or splits it across child copies of the same executable. Each chunk goes to a sibling
 * file with the same extension. A child started with that file as its only argument takes the
 * single-argument path in Main and solves its chunk in-process. Run returns once the children are
 * started; their ends are only reported through the Exited handler.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Diagnostics;

namespace Melvorix.Modsim.ModsimOptimization
{
    public class ModsimOptimizationTester
    {

        /// <summary>
        /// getOption casts an index in this array directly to ModsimOptimizationTestOption, so the
        /// order here must match the enum's order.
        /// </summary>
        public static readonly string[] Extensions = new string[] {
            ".hscen", ".gctdg", ".gc2bus", ".gcwind",          
        };

        private string _file;
        private string _basename;
        private string _ext;
        private readonly object _mylock = new object();
        private List<Process> _procList = new List<Process>();
        private int _nproc;
        /// <summary>
        /// One-based number of the chunk being filled; it names the chunk file and stops further
        /// splitting once it reaches _nproc.
        /// </summary>
        private int _listCnt;
        private IScenarioTestable _scens;
        private IScenarioTestable _currlist;
        private ModsimOptimizationTestOption _opt;

        public ModsimOptimizationTester(string file, int NumOfProcesses, ModsimOptimizationTestOption opt)
        {
            _file = file;
            // Full path without extension, e.g. C:\runs\set.gctdg gives C:\runs\set, to which
            // chunk files add _1, _2 and so on.
            _basename = Path.GetDirectoryName(Path.GetFullPath(file)) + "\\" + Path.GetFileNameWithoutExtension(file);
            _ext = Path.GetExtension(file);
            _nproc = NumOfProcesses;
            _opt = opt;
            _scens = GetList(_file);
        }

        public void Run()
        {
            // A count of 0 or 1, including the 0 left when no count was parsed, solves everything
            // in this process.
            if (_nproc > 1)
                RunMultipleProcesses();
            else
                RunScenarios(_scens);
        }

        private IScenarioTestable GetList(string file)
        {
            // A path that does not exist yields an empty list of the chosen type;
            // RunMultipleProcesses passes "" to get fresh chunk containers.
            if (!File.Exists(file))
                switch (_opt)
                {
                    case (ModsimOptimizationTestOption.HydroScenario):
                        return new HydroScenarioList();
                    case (ModsimOptimizationTestOption.GrandCouleeTDG):
                        return new GrandCouleeTDGList();
                    case (ModsimOptimizationTestOption.GrandCouleeTestBus):
                        return new GrandCouleeTestBusList();
                    case (ModsimOptimizationTestOption.GrandCouleeTestBusWind):
                        return new GrandCouleeTestBusWindList();
                    default:
                        throw new Exception("Option " + _opt.ToString() + " is not implemented in code.");
                }
            else
                switch (_opt)
                {
                    case (ModsimOptimizationTestOption.HydroScenario):
                        return HydroScenarioList.FromFile(file);
                    case (ModsimOptimizationTestOption.GrandCouleeTDG):
                        return GrandCouleeTDGList.FromFile(file);
                    case (ModsimOptimizationTestOption.GrandCouleeTestBus):
                        return GrandCouleeTestBusList.FromFile(file);
                    case (ModsimOptimizationTestOption.GrandCouleeTestBusWind):
                        return GrandCouleeTestBusWindList.FromFile(file);
                    default:
                        throw new Exception("Option " + _opt.ToString() + " is not implemented in code.");
                }
        }

        private void RunMultipleProcesses()
        {
            // Chunk size is the integer share per process, at least 1, and the last chunk takes
            // the remainder. With 10 scenarios and 3 processes, cnt is 3: chunks close at i = 2
            // and i = 5, the size test is skipped at i = 8 because _listCnt is already 3, and the
            // last chunk closes at i = 9 holding 4 scenarios.
            int cnt = _scens.Count / _nproc;
            if (cnt < 1)
                cnt = 1;
            _listCnt = 1;
            _currlist = GetList("");
            for (int i = 0; i < _scens.Count; i++)
            {
                _currlist.Add(_scens[i]);
                // && binds tighter than ||, so the final scenario always closes a chunk even when
                // the size test fails.
                if ((i + 1) % cnt == 0 && _listCnt != _nproc || i == _scens.Count - 1)
                {
                    RunOnNewProcess();
                    _currlist = GetList("");
                    _listCnt++;
                }
            }
        }

        private void RunOnNewProcess()
        {
            Console.WriteLine("Spawning new process to handle " + _currlist.Count + " simulations.");
            // Keeping the extension lets the child's getOption pick the same list type; the
            // contents come from each scenario's ToString and must be readable by FromFile.
            string file = _basename + "_" + _listCnt + _ext;
            _currlist.WriteToFile(file);
            
            // The quotes keep a path containing spaces together as one argument.
            Process currProc = Process.Start(typeof(ModsimOptimizationTester).Assembly.Location, "\"" + file + "\"");

            // Without EnableRaisingEvents the Exited handler below is never raised.
            currProc.EnableRaisingEvents = true;
            currProc.Exited += new EventHandler(currProc_Exited);
            _procList.Add(currProc);
        }

        void currProc_Exited(object sender, EventArgs e)
        {
            Process pr = (Process)sender;
            Console.WriteLine("Process " + pr.Id + " has finished with code " + pr.ExitCode);
        }

        public void RunScenarios(IScenarioTestable list)
        {
            // Failures are reported, not rethrown: a flagged error or an exception prints a
            // message and waits for a key press before returning.
            try
            {
                list.SolveAll();
                if (list.ErrorOccurred)
                {
                    Console.WriteLine("\n\nA non-critical simulation error occurred... Check outputs to ensure reasonable results.");
                    Console.WriteLine("\nPress any key to continue...");
                    Console.ReadKey();
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("\n\nError occurred while running... \n" + ex.ToString());
                Console.WriteLine("\nPress any key to continue...");
                Console.ReadKey();
            }
        }

        public static void Main(string[] args)
        {
            string file = "";
            int numprocesses = 0;

            // Two or more arguments give the file and process count; one existing path runs with a
            // count of 0; anything else leads to the prompt.
            if (args.Length != 1 || !File.Exists(args[0]))
            {
                if (args.Length > 1)
                {
                    file = args[0];
                    // A count that fails to parse stays 0, which gives a single-process run.
                    int.TryParse(args[1], out numprocesses);
                }

                // Keeps asking until an existing path is given; entering "q" in any case, or the end
                // of input, quits.
                while (!File.Exists(file))
                {
                    Console.WriteLine("Please specify an existing scenarios file path (q-quit): ");
                    file = Console.ReadLine();
                    if (file == null || file.ToLower().Equals("q"))
                        return;
                }
            }
            else
                file = args[0];
            ModsimOptimizationTestOption option = getOption(file);

            if (option == ModsimOptimizationTestOption.Undefined)
            {
                Console.WriteLine("The file needs to have one of the following extensions:\n\t" + string.Join("\n\t", Extensions));
                Console.WriteLine("\nPress any key to exit...");
                Console.ReadKey();
            }
            else
            {
                Console.WriteLine("Reading scenarios list.");
                ModsimOptimizationTester tester = new ModsimOptimizationTester(file, numprocesses, option);
                Console.WriteLine("\n\nRunning the networks...\n\n");
                tester.Run();
            }

        }

        private static ModsimOptimizationTestOption getOption(string file)
        {
            string ext = Path.GetExtension(file);
            for (int i = 0; i < Extensions.Length; i++)
                if (ext.Equals(Extensions[i]))
                    return (ModsimOptimizationTestOption)i;
            return ModsimOptimizationTestOption.Undefined;
        }

        
    }
}
