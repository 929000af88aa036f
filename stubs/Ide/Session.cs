// Part of the IDE stand-in: the paused program, read from a session file (see the README): the
// source file, then each stop with its function, language, line and variables.
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Ide
{
    public class Variable
    {
        public string Name, Type, Value;
        public List<Variable> Members = new List<Variable>();
    }

    public class Stop
    {
        public string Function, Language;
        public int Line;
        public List<Variable> Variables = new List<Variable>();
    }

    public class Session
    {
        public string SourcePath;
        public string[] Source;
        public List<Stop> Stops = new List<Stop>();

        public Session(string path)
        {
            var open = new List<Variable>();
            foreach (string line in File.ReadAllLines(path))
            {
                if (line.Trim() == "" || line.TrimStart().StartsWith("#"))
                    continue;
                string[] parts = line.Split('|').Select(p => p.Trim()).ToArray();
                if (parts[0] == "source")
                {
                    SourcePath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path)), parts[1]);
                    Source = File.ReadAllLines(SourcePath);
                }
                else if (parts[0] == "stop")
                {
                    Stops.Add(new Stop { Function = parts[1], Language = parts[2], Line = int.Parse(parts[3]) });
                    open.Clear();
                }
                else
                {
                    // Two spaces of indentation a level: a variable's members follow it.
                    int depth = (line.Length - line.TrimStart(' ').Length) / 2 - 1;
                    var variable = new Variable { Name = parts[0], Type = parts[1], Value = parts.Length > 2 ? parts[2] : "" };
                    (depth == 0 ? Stops.Last().Variables : open[depth - 1].Members).Add(variable);
                    open.RemoveRange(depth, open.Count - depth);
                    open.Add(variable);
                }
            }
        }
    }
}
