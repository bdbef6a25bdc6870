// Stand-in for the respiratory-rate program that POXUploadProcessing starts for device 21
// (RR_Process\resp.exe <ppg_dat.txt> <rate.txt>). It is not the real analysis: a record's rate is
// how often its wave rises through the record's mean.
using System.Globalization;
using System.IO;
using System.Linq;

internal static class Program
{
    private const int SamplesPerRecord = 200;

    private static void Main(string[] args)
    {
        double[] samples = File.ReadAllLines(args[0])
            .Where(line => line.Trim().Length > 0)
            .Select(line => double.Parse(line.Split('\t')[0], CultureInfo.InvariantCulture))
            .ToArray();
        var rates = new string[samples.Length / SamplesPerRecord];
        for (int r = 0; r < rates.Length; r++)
        {
            double[] wave = samples.Skip(r * SamplesPerRecord).Take(SamplesPerRecord).ToArray();
            double mean = wave.Average();
            int rises = Enumerable.Range(1, wave.Length - 1).Count(i => wave[i - 1] < mean && wave[i] >= mean);
            rates[r] = rises.ToString(CultureInfo.InvariantCulture);
        }
        // Written under a temporary name and then renamed, so the caller, which polls for the
        // file, never reads it half written.
        File.WriteAllLines(args[1] + ".tmp", rates);
        File.Delete(args[1]);
        File.Move(args[1] + ".tmp", args[1]);
    }
}
