using System.Diagnostics;
using System.IO;
using System.Linq;
using WinAutomation.Actions.Runtime;
using Xunit;

// Each test copies the runner's exe alone into a new folder (no stand-in DLL beside it) and runs it there.
public class RunnerTests
{
    static string CopyExe()
    {
        string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        string exe = typeof(Form1).Assembly.Location;
        File.Copy(exe, Path.Combine(dir, Path.GetFileName(exe)));
        return dir;
    }

    static int Run(string dir, string args, out string output, out string error)
    {
        var start = new ProcessStartInfo("mono", "WinAutomation.Actions.Runtime.exe " + args)
        { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        using (Process p = Process.Start(start))
        {
            var errorRead = p.StandardError.ReadToEndAsync();
            output = p.StandardOutput.ReadToEnd();
            error = errorRead.Result;
            Assert.True(p.WaitForExit(120000));
            return p.ExitCode;
        }
    }

    [Fact]
    public void NumbersAreSummedAndTheRunCounterIsSavedAndRestored()
    {
        string dir = CopyExe(), output, error;
        string config = Path.Combine(dir, "WinAutomation.Actions.Runtime.config");
        Assert.Equal(0, Run(dir, "2 3", out output, out error));
        Assert.Equal("Sum: 5", output.Trim());
        Assert.Contains("<Variable Name=\"RunCount\">1</Variable>", File.ReadAllText(config));
        Assert.Equal(0, Run(dir, "1.5 -4", out output, out error));
        Assert.Equal("Sum: -2.5", output.Trim());
        Assert.Contains("<Variable Name=\"RunCount\">2</Variable>", File.ReadAllText(config));
        Directory.Delete(dir, true);
    }

    [Fact]
    public void ANonNumberFailsTheActionWithTheErrorLine()
    {
        string dir = CopyExe(), output, error;
        Assert.Equal(1, Run(dir, "2 x", out output, out error));
        // Mono's X11 driver may warn first ("Could not set X locale modifiers"): the action's error is the last line.
        Assert.Equal("Error in action Add numbers: 'x' is not a number", error.Trim().Split('\n').Last());
        Assert.Equal("", output.Trim());
        Directory.Delete(dir, true);
    }
}
