// Stand-in for cmd.exe, the Windows command interpreter, which is not to be had on Linux.
// It runs "cmd.exe /c file.bat [args]" in the current folder, with the few commands the
// project's batch files use: @echo off, echo, cls, del (with wildcards), copy (overwrites), exit,
// and program lines "path\prog[.exe] args [<input]", the program's name quoted where its path
// holds a space. Names match case-insensitively, as on Windows; a managed .exe runs under mono.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

class Cmd
{
    static int Main(string[] args)
    {
        if (args.Length < 2 || !args[0].Equals("/c", StringComparison.OrdinalIgnoreCase))
        {
            Console.Error.WriteLine("usage: cmd.exe /c file.bat [args]");
            return 1;
        }
        string batch = Find(args[1]);
        if (batch == null)
        {
            Console.Error.WriteLine("cmd.exe: cannot find " + args[1]);
            return 1;
        }
        if (!batch.EndsWith(".bat", StringComparison.OrdinalIgnoreCase))
            return Run(batch, string.Join(" ", args.Skip(2)), null);
        int code = 0;
        foreach (string raw in File.ReadAllLines(batch))
        {
            string line = raw.Trim().TrimStart('@').Trim();
            if (line.Length == 0) continue;
            string[] words = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
            string verb = words[0].ToLowerInvariant();
            if (verb == "exit") break;
            if (verb == "cls" || line.Equals("echo off", StringComparison.OrdinalIgnoreCase)) continue;
            if (verb == "echo") { Console.WriteLine(line.Substring(4).Trim()); continue; }
            if (verb == "del") { foreach (string w in words.Skip(1)) Delete(w); continue; }
            if (verb == "copy" && words.Length >= 3) { Copy(words[1], words[2]); continue; }
            code = RunLine(line);
        }
        return code;
    }

    /// <summary>The file the name means, matched case-insensitively; null when there is none.</summary>
    static string Find(string name)
    {
        string path = Path.GetFullPath(name.Replace('\\', '/'));
        if (File.Exists(path)) return path;
        string dir = Path.GetDirectoryName(path);
        if (!Directory.Exists(dir)) return null;
        return Directory.GetFiles(dir).FirstOrDefault(f =>
            string.Equals(Path.GetFileName(f), Path.GetFileName(path), StringComparison.OrdinalIgnoreCase));
    }

    static void Delete(string pattern)
    {
        string path = Path.GetFullPath(pattern.Replace('\\', '/'));
        string dir = Path.GetDirectoryName(path);
        if (!Directory.Exists(dir)) return;
        var match = new Regex("^" + Regex.Escape(Path.GetFileName(path)).Replace(@"\*", ".*").Replace(@"\?", ".") + "$",
            RegexOptions.IgnoreCase);
        foreach (string f in Directory.GetFiles(dir).Where(f => match.IsMatch(Path.GetFileName(f))))
            File.Delete(f);
    }

    static void Copy(string from, string to)
    {
        string source = Find(from);
        if (source == null)
        {
            Console.Error.WriteLine("The system cannot find the file specified: " + from);
            return;
        }
        // An existing target keeps its own name, as on Windows.
        string target = Find(to) ?? Path.GetFullPath(to.Replace('\\', '/'));
        File.Copy(source, target, true);
        Console.WriteLine("        1 file(s) copied.");
    }

    static int RunLine(string line)
    {
        string input = null;
        int lt = line.IndexOf('<');
        if (lt >= 0)
        {
            input = line.Substring(lt + 1).Trim();
            line = line.Substring(0, lt).Trim();
        }
        // A program name in quotes may hold spaces: "path with space\prog.exe" args
        int quote = line.StartsWith("\"") ? line.IndexOf('"', 1) : -1;
        string[] words = quote > 0 ? new[] { line.Substring(1, quote - 1), line.Substring(quote + 1).Trim() }
            : line.Split(new[] { ' ', '\t' }, 2, StringSplitOptions.RemoveEmptyEntries);
        string program = Find(words[0]) ?? Find(words[0] + ".exe");
        if (program == null)
        {
            Console.Error.WriteLine("'" + words[0] + "' is not recognized as an internal or external command.");
            return 9009;
        }
        string inputFile = input == null ? null : Find(input);
        if (input != null && inputFile == null)
        {
            Console.Error.WriteLine("The system cannot find the file specified: " + input);
            return 1;
        }
        return Run(program, words.Length > 1 ? words[1] : "", inputFile);
    }

    static int Run(string program, string arguments, string inputFile)
    {
        var start = new ProcessStartInfo { UseShellExecute = false, RedirectStandardInput = inputFile != null };
        if (IsManaged(program))
        {
            start.FileName = "mono";
            start.Arguments = "\"" + program + "\" " + arguments;
        }
        else
        {
            start.FileName = program;
            start.Arguments = arguments;
        }
        using (Process p = Process.Start(start))
        {
            if (inputFile != null)
            {
                p.StandardInput.Write(File.ReadAllText(inputFile));
                p.StandardInput.Close();
            }
            p.WaitForExit();
            return p.ExitCode;
        }
    }

    static bool IsManaged(string program)
    {
        using (var f = File.OpenRead(program))
            return f.ReadByte() == 'M' && f.ReadByte() == 'Z';
    }
}
