/*
 * Installs the Sistema Romaneio desktop system after a serial check tied to the machine. Main
 * shows a machine code and compares the typed serial with one it computes locally: MachineCode
 * hashes machine identity, SerialFor hashes that code again, and NormalizeSerial reshapes the
 * input through the same CodeFromHash format so the strings can be compared directly. If they
 * match, the embedded zip is extracted to a fixed folder, launcher scripts are written, and a
 * desktop shortcut is created through late-bound COM. Exit code 1 means a rejected serial or a
 * failed install, and 0 means success.
 */
using System.IO.Compression;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;

internal class Program
{
    private static async Task<int> Main(string[] args)
    {
        Console.ForegroundColor = ConsoleColor.Green;
        Console.WriteLine("Instalador - Sistema Romaneio");
        Console.ResetColor();
        Console.WriteLine();

        var machineCode = MachineCode();
        var expectedSerial = SerialFor(machineCode);
        Console.WriteLine("Codigo da maquina: " + machineCode);
        Console.WriteLine();
        Console.WriteLine("Informe o serial de instalacao para continuar.");
        Console.WriteLine();
        Console.Write("Serial: ");

        // A null from ReadLine, as at end of input, is treated as an empty serial, which
        // normalizes to an all-zero ROM code.
        var informed = NormalizeSerial(Console.ReadLine() ?? "");
        if (informed != expectedSerial)
        {
            Console.WriteLine();
            Console.ForegroundColor = ConsoleColor.Red;
            Console.WriteLine("Serial invalido. Instalacao cancelada.");
            Console.WriteLine("Confira o codigo da maquina e solicite a serial correta.");
            Console.ResetColor();
            Pause();
            return 1;
        }

        try
        {
            const string installDir = @"C:\Sistema Romaneio";
            var dataDir = Path.Combine(installDir, "Data");
            Directory.CreateDirectory(installDir);
            Directory.CreateDirectory(dataDir);

            Console.WriteLine();
            Console.WriteLine("Instalando em: " + installDir);

            // The name must match the embedded resource exactly. A missing resource becomes an
            // exception and is reported by the catch below.
            using var payloadStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("SistemaRomaneio.zip")
                ?? throw new InvalidOperationException("Pacote do sistema nao foi encontrado dentro do instalador.");
            // The GUID in N format gives each run its own temporary file name, so concurrent or
            // leftover copies do not collide.
            var tempZip = Path.Combine(Path.GetTempPath(), $"SistemaRomaneio_{Guid.NewGuid():N}.zip");
            await using (var tempFile = File.Create(tempZip))
            {
                await payloadStream.CopyToAsync(tempFile);
            }
            // Overwrite is on, so running the installer again replaces files that were installed
            // before. The temporary copy is deleted even when the extraction fails.
            try
            {
                ZipFile.ExtractToDirectory(tempZip, installDir, true);
            }
            finally
            {
                File.Delete(tempZip);
            }

            // Each script changes to its own folder through %~dp0 before starting the executable,
            // so relative paths resolve inside the install folder wherever the script is launched
            // from.
            await File.WriteAllTextAsync(Path.Combine(installDir, "Abrir Sistema Romaneio.cmd"), "@echo off\ncd /d \"%~dp0\"\nstart \"\" \"SistemaRomaneioDesktop.exe\"");
            await File.WriteAllTextAsync(Path.Combine(installDir, "Abrir API Online Romaneio.cmd"), "@echo off\ncd /d \"%~dp0OnlineApi\"\nstart \"\" \"SistemaRomaneio.exe\"");

            var shortcut = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "Sistema Romaneio.lnk");
            // A desktop .cmd with this name is deleted so that only the new .lnk shortcut remains.
            var oldCmd = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "Sistema Romaneio.cmd");
            if (File.Exists(oldCmd))
            {
                File.Delete(oldCmd);
            }
            var target = Path.Combine(installDir, "SistemaRomaneioDesktop.exe");
            var icon = Path.Combine(installDir, "favicon.ico");
            // If the package has no favicon.ico, the shortcut uses the icon embedded in the
            // executable.
            if (!File.Exists(icon))
            {
                icon = target;
            }
            CreateShortcut(shortcut, target, installDir, icon);

            Console.WriteLine();
            Console.ForegroundColor = ConsoleColor.Green;
            Console.WriteLine("Instalacao concluida com sucesso.");
            Console.ResetColor();
            Console.WriteLine("Atalho criado na Area de Trabalho: " + shortcut);
            Console.WriteLine();
            Console.WriteLine("Para acessar, abra o atalho Sistema Romaneio.");
            Pause();
            return 0;
        }
        catch (Exception ex)
        {
            Console.WriteLine();
            Console.ForegroundColor = ConsoleColor.Red;
            Console.WriteLine("Falha na instalacao.");
            Console.ResetColor();
            // Only the message is shown, so the stack trace is not printed on the console.
            Console.WriteLine(ex.Message);
            Pause();
            return 1;
        }
    }

    /// <summary>
    /// Waits for Enter so the console window stays open long enough to read the result.
    /// </summary>
    internal static void Pause()
    {
        Console.WriteLine();
        Console.WriteLine("Pressione ENTER para fechar.");
        Console.ReadLine();
    }

    /// <summary>
    /// Keeps only letters and digits, uppercased, then cuts or pads the result to 16 characters and
    /// splits it into four groups. For example, "A1B2C3D4E5F60718" with "SRM" becomes
    /// "SRM-A1B2-C3D4-E5F6-0718", and "AB" becomes "ROM-AB00-0000-0000-0000".
    /// </summary>
    internal static string CodeFromHash(string value, string prefix)
    {
        var clean = new string(value.ToUpperInvariant().Where(char.IsLetterOrDigit).ToArray());
        clean = clean[..Math.Min(16, clean.Length)].PadRight(16, '0');
        return $"{prefix}-{clean[..4]}-{clean[4..8]}-{clean[8..12]}-{clean[12..16]}";
    }

    internal static string TextHash(string value)
    {
        // Produces 64 uppercase hex characters. The callers keep only the first 16.
        return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(value)));
    }

    internal static string MachineCode()
    {
        var guid = "";
        try
        {
            using var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Cryptography");
            guid = key?.GetValue("MachineGuid")?.ToString() ?? "";
        }
        catch
        {
            guid = "";
        }

        return CodeFromHash(TextHash($"{Environment.MachineName}|{Environment.UserDomainName}|{guid}")[..16], "SRM");
    }

    internal static string SerialFor(string machineCode)
    {
        // The code includes its "SRM-" prefix and dashes when it is hashed, so the exact formatted
        // string determines the serial.
        return CodeFromHash(TextHash(machineCode + "|SERIAL-SALT-PLACEHOLDER")[..16], "ROM");
    }

    internal static string NormalizeSerial(string value)
    {
        // Accepts the serial typed with or without the prefix, dashes, spaces or lowercase. For
        // example, " rom-a1b2-c3d4-e5f6-0718 " becomes "ROMA1B2C3D4E5F60718", loses the "ROM", and
        // is rebuilt as "ROM-A1B2-C3D4-E5F6-0718".
        var clean = new string(value.Trim().ToUpperInvariant().Where(char.IsLetterOrDigit).ToArray());
        if (clean.StartsWith("ROM"))
        {
            clean = clean[3..];
        }
        return CodeFromHash(clean, "ROM");
    }

    internal static void CreateShortcut(string shortcutPath, string targetPath, string workingDirectory, string iconPath)
    {
        // GetTypeFromProgID returns null when the ProgID is not registered, so that case is turned
        // into an exception with a readable message.
        var shellType = Type.GetTypeFromProgID("WScript.Shell") ?? throw new InvalidOperationException("Nao foi possivel acessar o criador de atalhos do Windows.");
        object? shell = null;
        object? shortcut = null;
        try
        {
            shell = Activator.CreateInstance(shellType) ?? throw new InvalidOperationException("Nao foi possivel criar o atalho do Windows.");
            // Uses reflection calls on the COM object because no interop types are referenced. The
            // shortcut file is only written to disk when Save runs.
            shortcut = shellType.InvokeMember("CreateShortcut", BindingFlags.InvokeMethod, null, shell, [shortcutPath])
                ?? throw new InvalidOperationException("Nao foi possivel criar o atalho do Windows.");
            var shortcutType = shortcut.GetType();
            shortcutType.InvokeMember("TargetPath", BindingFlags.SetProperty, null, shortcut, [targetPath]);
            shortcutType.InvokeMember("WorkingDirectory", BindingFlags.SetProperty, null, shortcut, [workingDirectory]);
            shortcutType.InvokeMember("IconLocation", BindingFlags.SetProperty, null, shortcut, [iconPath]);
            shortcutType.InvokeMember("Description", BindingFlags.SetProperty, null, shortcut, ["Sistema Romaneio"]);
            shortcutType.InvokeMember("Save", BindingFlags.InvokeMethod, null, shortcut, Array.Empty<object>());
        }
        finally
        {
            // Both COM objects are released even when a property call throws, the shortcut before
            // the shell that created it.
            if (shortcut is not null && Marshal.IsComObject(shortcut))
            {
                Marshal.FinalReleaseComObject(shortcut);
            }
            if (shell is not null && Marshal.IsComObject(shell))
            {
                Marshal.FinalReleaseComObject(shell);
            }
        }
    }
}
