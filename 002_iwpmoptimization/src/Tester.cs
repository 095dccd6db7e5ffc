/*
 * Reads a scenario file, picking the scenario type from its extension, and runs the scenarios. It
 * either solves them in this process or splits them into chunk files and starts one copy of this
 * executable per chunk. Main gets the file path from the arguments or by prompting. GetList builds
 * the typed list, and Run chooses between the two ways of running. A child process is given only
 * its chunk path, so it runs that chunk itself.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Diagnostics;

namespace iwpm.optimization {
  public enum TestOption { HydroScenario, GrandCouleeTDG, GrandCouleeTestBus, GrandCouleeTestBusWind, Undefined }

  public partial class Tester {
    /// <summary>
    /// The position of each extension must match the TestOption order, because getOption casts the
    /// index straight to the enum.
    /// </summary>
    public readonly static string[] Extensions ={
                                                  ".hscen",
                                                  ".gctdg",
                                                  ".gc2bus",
                                                  ".gcwind"
                                                };

    private string _file;
    private string _basename;
    private string _ext;
    private int _nproc;
    private int _listCnt;
    private object _mylock;
    private List<Process> _procList;
    private TestOption _opt;
    /// <summary>
    /// _scens holds every scenario read from the file; _currlist is the chunk being built for the
    /// next child process.
    /// </summary>
    private IScenarioTestable _scens, _currlist;

    public Tester(string file, int NumOfProcesses, TestOption opt) {
      _mylock = new object();
      _procList = new List<Process>();
      _file = file;
      _basename = Path.GetDirectoryName(Path.GetFullPath(file)) + "\\" + Path.GetFileNameWithoutExtension(file);
      _ext = Path.GetExtension(file);
      _nproc = NumOfProcesses;
      _opt = opt;

      _scens = GetList(_file);
    }
    public void Run() {
      if (_nproc > 1)
        RunMultipleProcesses();
      else
        RunScenarios(_scens);
    }

    /// <summary>
    /// When the file does not exist, an empty list of the right type is returned, and GetList("")
    /// relies on this to start each new chunk.
    /// </summary>
    IScenarioTestable GetList(string file) {
      if (!File.Exists(file)) {
        switch (_opt) {
          case TestOption.HydroScenario:
            return new HydroScenarioList();
          case TestOption.GrandCouleeTDG:
            return new GrandCouleeTDGList();
          case TestOption.GrandCouleeTestBus:
            return new GrandCouleeTestBusList();
          case TestOption.GrandCouleeTestBusWind:
            return new GrandCouleeTestBusWindList();
          default:
            throw new Exception("Option " + _opt + " is not implemented in code.");
        }
      }

      switch (_opt) {
        case TestOption.HydroScenario:
          return HydroScenarioList.FromFile(file);
        case TestOption.GrandCouleeTDG:
          return GrandCouleeTDGList.FromFile(file);
        case TestOption.GrandCouleeTestBus:
          return GrandCouleeTestBusList.FromFile(file);
        case TestOption.GrandCouleeTestBusWind:
          return GrandCouleeTestBusWindList.FromFile(file);
        default:
          throw new Exception("Option " + _opt + " is not implemented in code.");
      }
    }

    void RunMultipleProcesses() {
      // Chunks have Count / _nproc scenarios each, and the last one takes the remainder. For
      // example, 10 scenarios on 3 processes give chunks of 3, 3 and 4. With fewer scenarios than
      // processes the size is raised to 1, so each scenario gets its own process. An empty list
      // spawns nothing.
      int breaklen = _scens.Count / _nproc;
      if (breaklen < 1) breaklen = 1;
      _listCnt = 1;
      _currlist = GetList("");
      for (int i = 0; i < _scens.Count; i++) {
        _currlist.Add(_scens[i]);

        // `&&` binds tighter than `||`. A full chunk is flushed only while this is not the last
        // allowed process, but the final scenario always flushes whatever is left.
        if ((i + 1) % breaklen == 0 && _listCnt != _nproc || i == _scens.Count - 1) {
          RunOnNewProcess();
          _currlist = GetList("");
          _listCnt++;
        }
      }
    }
    void RunOnNewProcess() {
      Console.WriteLine("Spawning new process to handle " + _currlist.Count + " simulations.");

      // The chunk file keeps the original extension, so the child's getOption picks the same
      // scenario type.
      string filename = _basename + "_" + _listCnt + _ext;
      _currlist.WriteToFile(filename);

      // The child gets a single existing-file argument, so its Main leaves nproc at 0 and it
      // solves the chunk in-process. The parent does not wait for it and only reports its exit.
      Process currProc = Process.Start(this.GetType().Assembly.Location,
        "\"" + filename + "\"");
      currProc.EnableRaisingEvents = true;
      currProc.Exited += new EventHandler(currProc_Exited);
      _procList.Add(currProc);
    }
    void currProc_Exited(object sender, EventArgs e) {
      Process self = (Process)sender;
      Console.WriteLine("Process " + self.Id + " has finished with code " + self.ExitCode);
    }

    public void RunScenarios(IScenarioTestable list) {
      try {
        list.SolveAll();
        if (list.ErrorOccurred) {
          Console.WriteLine("\n\nA non-critical simulation error occurred... Check outputs to ensure reasonable results.");
          Console.WriteLine("\nPress any key to continue...");
          Console.ReadKey();
        }
      } catch (Exception ex) {
        Console.WriteLine("\n\nError occurred while running... \n" + ex.ToString());
        Console.WriteLine("\nPress any key to continue...");
        Console.ReadKey();
      }
    }

    public static void Main(string[] args) {
      string filename = "";
      int nproc = 0;
      // Two or more arguments supply the path and the process count. If the count fails to parse,
      // nproc stays 0, which means running in-process.
      if (args.Length != 1 || !File.Exists(args[0])) {
        if (args.Length > 1) {
          filename = args[0];
          int.TryParse(args[1], out nproc);
        }

        while (!File.Exists(filename)) {
          Console.WriteLine("Please specify an existing scenarios file path (q-quit): ");
          filename = Console.ReadLine();
          // ReadLine returns null at end of input, which quits as q does.
          if (filename == null || filename.ToLower().Equals("q"))
            return;
        }
      }
      else {
        filename = args[0];
      }

      TestOption opt = getOption(filename);
      if (opt == TestOption.Undefined) {
        Console.WriteLine("The file needs to have one of the following extensions:\n\t"
          + String.Join("\n\t", Extensions));
        Console.WriteLine("\nPress any key to exit...");
        Console.ReadKey();
        return;
      }

      Console.WriteLine("Reading scenarios list.");
      Tester tester = new Tester(filename, nproc, opt);
      Console.WriteLine("\n\nRunning the networks...\n\n");
      tester.Run();
    }

    static TestOption getOption(string file) {
      string ext = Path.GetExtension(file);
      for (int i = 0; i < Extensions.Length; i++) {
        // The match is exact and case-sensitive, so an upper-case extension gives Undefined.
        if (ext.Equals(Extensions[i]))
          return (TestOption)i;
      }
      return TestOption.Undefined;
    }
  }
}
