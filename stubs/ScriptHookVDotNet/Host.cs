// Stands in for the game's script host: the in-memory world, the game clock, the keyboard and the
// loading and driving of Script instances. The runner (stubs/Runner) and the tests drive it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using GTA.Math;

namespace GTA
{
    public static class Host
    {
        public const int FrameTime = 16;
        public static TextWriter Output = Console.Out;
        public static int GameTime;
        public static TimeSpan DayTime;
        public static Player Player;
        public static Entity AimTarget;
        public static readonly List<Entity> Entities = new List<Entity>();
        public static readonly List<Script> Scripts = new List<Script>();
        public static readonly List<string> Natives = new List<string>();
        public static readonly List<string> Drawn = new List<string>();
        public static readonly Queue<string> UserInput = new Queue<string>();
        public static readonly HashSet<Keys> HeldKeys = new HashSet<Keys>();
        // The keys held when the last frame ended, for the natives that ask what was just pressed.
        public static HashSet<Keys> HeldLastFrame = new HashSet<Keys>();
        // The names behind the hashes seen so far, so that relationship groups print by name.
        public static readonly Dictionary<int, string> Names = new Dictionary<int, string>();
        internal static int nextHandle = 1;

        static Host() { Reset(); }

        // A new, empty world with the player standing at the origin.
        public static void Reset()
        {
            Entities.Clear(); Scripts.Clear(); Natives.Clear(); Drawn.Clear(); UserInput.Clear(); HeldKeys.Clear(); HeldLastFrame.Clear();
            GameTime = 0; DayTime = TimeSpan.FromHours(12); AimTarget = null; nextHandle = 1;
            Player = new Player(new Ped(new Model("player_zero"), Vector3.Zero));
        }

        public static void Log(string line) => Output.WriteLine(line);

        public static T Find<T>(int handle) where T : Entity =>
            Entities.FirstOrDefault(e => e.Handle == handle) as T;

        // Creates every Script subclass of the assembly, as the host does at load.
        public static void Load(string path)
        {
            var assembly = Assembly.LoadFrom(path);
            foreach (var type in assembly.GetTypes().Where(t => t.IsSubclassOf(typeof(Script)) && !t.IsAbstract))
            {
                try
                {
                    Scripts.Add((Script)Activator.CreateInstance(type));
                    Log($"[host] started {type.FullName}");
                }
                catch (TargetInvocationException ex)
                {
                    Log($"[host] {type.FullName} failed to start: {ex.InnerException}");
                }
            }
        }

        public static void RunTicks(int count)
        {
            for (int i = 0; i < count; i++)
            {
                GameTime += FrameTime;
                Drawn.Clear();
                foreach (var script in Scripts.ToArray())
                {
                    if (script.Aborted || GameTime - script.LastTick < script.Interval) continue;
                    script.LastTick = GameTime;
                    Raise(script, s => s.OnTick());
                }
                HeldLastFrame = new HashSet<Keys>(HeldKeys);
            }
        }

        public static void KeyDown(Keys key)
        {
            var args = new KeyEventArgs(key | Modifiers());
            HeldKeys.Add(key);
            foreach (var script in Scripts.ToArray()) Raise(script, s => s.OnKeyDown(args));
        }

        public static void KeyUp(Keys key)
        {
            HeldKeys.Remove(key);
            var args = new KeyEventArgs(key | Modifiers());
            foreach (var script in Scripts.ToArray()) Raise(script, s => s.OnKeyUp(args));
        }

        static Keys Modifiers()
        {
            Keys mods = Keys.None;
            if (HeldKeys.Overlaps(new[] { Keys.ControlKey, Keys.LControlKey, Keys.RControlKey })) mods |= Keys.Control;
            if (HeldKeys.Overlaps(new[] { Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey })) mods |= Keys.Shift;
            if (HeldKeys.Overlaps(new[] { Keys.Menu, Keys.LMenu, Keys.RMenu })) mods |= Keys.Alt;
            return mods;
        }

        // An exception from a handler is printed and stops that script, as the host does.
        static void Raise(Script script, Action<Script> handler)
        {
            if (script.Aborted) return;
            try { handler(script); }
            catch (Exception ex)
            {
                script.Aborted = true;
                Log($"[host] {script.GetType().FullName} stopped: {ex}");
            }
        }
    }
}
