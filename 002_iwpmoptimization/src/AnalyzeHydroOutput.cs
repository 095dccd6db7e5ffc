using System.IO;

namespace iwpm.optimization {
  public class AnalyzeHydroOutput {
    public static void Main(string[] args) {
      // Replaces args[0] with the folder of the given path, so a file inside the output folder
      // also works.
      if (!Directory.Exists(
          args[0] = Path.GetDirectoryName(Path.GetFullPath(args[0])))) return;

      HydroAnalyzer analyzer = new HydroAnalyzer(args[0]);
      analyzer.Read();
      analyzer.WriteAnalysis();
    }
  }
}
