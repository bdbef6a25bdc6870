// Stand-in for the sleep analysis program that POXUploadProcessing starts for device 21
// (SS_Process\Acc_SleepAnalysis.exe <ACC_data.txt> <SleepRecords.txt>). It is not the real
// analysis: it scores each record by how much the accelerometer moves within it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

internal static class Program
{
    private const int SamplesPerRecord = 10;

    // Mean change of the acceleration's magnitude between samples, in the device's raw units,
    // from which a record counts as awake (0) or light sleep (1); below both it is deep sleep (2).
    private const double WakeActivity = 20;
    private const double LightActivity = 5;

    private static int Main(string[] args)
    {
        string[] lines;
        try
        {
            lines = File.ReadAllLines(args[0]);
        }
        catch (Exception)
        {
            Write(args[1], new[] { "1" });
            return 0;
        }
        double[] magnitudes = lines
            .Where(line => line.Trim().Length > 0 && !line.StartsWith("#"))
            .Select(line => Math.Sqrt(line.Split('\t').Select(v => Math.Pow(double.Parse(v, CultureInfo.InvariantCulture), 2)).Sum()))
            .ToArray();
        int records = magnitudes.Length / SamplesPerRecord;
        if (records == 0)
        {
            Write(args[1], new[] { "2" });
            return 0;
        }
        var activity = new double[records];
        var states = new int[records];
        for (int r = 0; r < records; r++)
        {
            for (int i = r * SamplesPerRecord + 1; i < (r + 1) * SamplesPerRecord; i++)
            {
                activity[r] += Math.Abs(magnitudes[i] - magnitudes[i - 1]) / (SamplesPerRecord - 1);
            }
            states[r] = activity[r] >= WakeActivity ? 0 : activity[r] >= LightActivity ? 1 : 2;
        }
        int asleep = states.Count(s => s != 0);
        var output = new List<string>
        {
            "0",
            "Records " + records,
            "Wake " + states.Count(s => s == 0),
            "Light " + states.Count(s => s == 1),
            "Deep " + states.Count(s => s == 2),
            "Asleep " + asleep,
            "SleepEfficiency " + (100 * asleep / records) + "%",
            "MeanActivity " + activity.Average().ToString("0.00", CultureInfo.InvariantCulture),
        };
        output.AddRange(states.Select(s => s.ToString(CultureInfo.InvariantCulture)));
        Write(args[1], output);
        return 0;
    }

    /// <summary>
    /// Writes under a temporary name and then renames, so the caller, which polls for the file,
    /// never reads it half written.
    /// </summary>
    private static void Write(string path, IEnumerable<string> lines)
    {
        File.WriteAllLines(path + ".tmp", lines);
        File.Delete(path);
        File.Move(path + ".tmp", path);
    }
}
