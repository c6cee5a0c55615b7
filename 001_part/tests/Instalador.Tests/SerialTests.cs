/*
 * Runs the built installer as a child process through dotnet, types a serial on its standard
 * input, and checks from its console output and exit code that the serial is refused while the
 * machine code is still printed.
 */
using System.Diagnostics;
using Xunit;

namespace Instalador.Tests;

public class SerialTests
{
    [Fact]
    public void WrongSerialIsRefusedWithExitCode1()
    {
        const string serial = "ROM-0000-0000-0000-0000";
        var dll = Path.Combine(AppContext.BaseDirectory, "Instalador.dll");
        var start = new ProcessStartInfo("dotnet", [dll])
        {
            RedirectStandardInput = true,
            RedirectStandardOutput = true,
            UseShellExecute = false,
        };
        using var process = Process.Start(start)!;
        process.StandardInput.WriteLine(serial);
        process.StandardInput.WriteLine();
        // Closing input makes any further read by the installer see end of input instead of
        // waiting for keys that never come.
        process.StandardInput.Close();
        // Reading all output before WaitForExit keeps a full output pipe from stalling the child,
        // and the 30-second limit fails the test rather than hanging it.
        var output = process.StandardOutput.ReadToEnd();
        Assert.True(process.WaitForExit(30000));

        Assert.Contains("Codigo da maquina: SRM-", output);
        Assert.Contains("Serial invalido", output);
        Assert.Equal(1, process.ExitCode);
    }
}
