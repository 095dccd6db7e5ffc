using System.IO;

namespace iwpm.optimization {
  public class AnalyzeHydroOutput {
    public static void Main(string[] args) {
      if (args.Length == 0) {
        System.Console.WriteLine("Usage: AnalyzeHydroOutput <output folder, or a file in it>");
        return;
      }
      // A folder is taken by its full path; any other path is replaced with its folder, so a file
      // inside the output folder also works.
      if (!Directory.Exists(
          args[0] = Directory.Exists(args[0]) ? Path.GetFullPath(args[0]) : Path.GetDirectoryName(Path.GetFullPath(args[0])))) return;

      HydroAnalyzer analyzer = new HydroAnalyzer(args[0]);
      analyzer.Read();
      analyzer.WriteAnalysis();
    }
  }
}
