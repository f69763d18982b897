// Stands in for the game's script host: GTA.Native of its .NET API. Every native call is recorded
// and printed by name; the few natives whose result or effect a script reads answer from the world.
using System;
using System.Globalization;
using System.Linq;

namespace GTA.Native
{
    public enum Hash : ulong
    {
        ATTACH_VEHICLE_TO_TOW_TRUCK = 0x29A16F8D621C4508,
        GET_CLOSEST_VEHICLE = 0xF73EB622C4F1689B,
        GET_HASH_KEY = 0xD24D37CC275948CC,
        SET_AUDIO_FLAG = 0xB9EFD5C25018725A,
        SET_PED_TO_RAGDOLL = 0xAE99FB955581844A,
        TASK_START_SCENARIO_IN_PLACE = 0x142A02425FF02BD9,
        _PLAY_AMBIENT_SPEECH1 = 0x8E04FEDD28D42462,
        // Text and rectangle drawing, which the host turns into the frame's drawn lines.
        DRAW_RECT = 0x3A618A217E5154F0,
        SET_TEXT_COLOUR = 0xBE6B23FFA53FB442,
        _ADD_TEXT_COMPONENT_STRING = 0x6C188BE134E074AA,
        _DRAW_TEXT = 0xCD015E5BB0D96A57,
    }

    public enum WeaponHash : uint
    {
        Unarmed = 2725352035,
        Pistol = 453432689,
    }

    public sealed class InputArgument
    {
        internal readonly object Value;
        public InputArgument(object value) { Value = value; }

        public static implicit operator InputArgument(byte value) => new InputArgument(value);
        public static implicit operator InputArgument(int value) => new InputArgument(value);
        public static implicit operator InputArgument(uint value) => new InputArgument(value);
        public static implicit operator InputArgument(long value) => new InputArgument(value);
        public static implicit operator InputArgument(float value) => new InputArgument(value);
        public static implicit operator InputArgument(double value) => new InputArgument(value);
        public static implicit operator InputArgument(bool value) => new InputArgument(value);
        public static implicit operator InputArgument(string value) => new InputArgument(value);
        public static implicit operator InputArgument(Entity value) => new InputArgument(value);

        public override string ToString() => Value is IFormattable f ? f.ToString(null, CultureInfo.InvariantCulture) : Value is string s ? "\"" + s + "\"" : Value?.ToString() ?? "null";
    }

    public static class Function
    {
        // The game's one-at-a-time hash of a lower-cased name (GET_HASH_KEY, relationship groups, models).
        public static int Joaat(string text)
        {
            uint hash = 0;
            foreach (char c in text.ToLowerInvariant())
            {
                hash += c; hash += hash << 10; hash ^= hash >> 6;
            }
            hash += hash << 3; hash ^= hash >> 11; hash += hash << 15;
            Host.Names[unchecked((int)hash)] = text;
            return unchecked((int)hash);
        }

        public static void Call(Hash hash, params InputArgument[] arguments) => Invoke(hash, arguments);
        public static void Call(long hash, params InputArgument[] arguments) => Invoke(unchecked((Hash)hash), arguments);
        public static T Call<T>(Hash hash, params InputArgument[] arguments) => Convert<T>(Invoke(hash, arguments));
        public static T Call<T>(long hash, params InputArgument[] arguments) => Convert<T>(Invoke(unchecked((Hash)hash), arguments));

        static T Convert<T>(object result)
        {
            if (result == null) return default(T);
            if (result is T value) return value;
            return (T)System.Convert.ChangeType(result, typeof(T), CultureInfo.InvariantCulture);
        }

        // Dark text is what the menus draw on their light (highlighted) rows: it is shown in brackets.
        static bool darkText;
        static object Arg(InputArgument[] args, int i) => args[i].Value;
        static float Float(InputArgument[] args, int i) => System.Convert.ToSingle(args[i].Value, CultureInfo.InvariantCulture);

        static object Invoke(Hash hash, InputArgument[] args)
        {
            string name = Enum.IsDefined(typeof(Hash), hash) ? hash.ToString() : "0x" + ((ulong)hash).ToString("X16");
            string call = name + "(" + string.Join(", ", args.Select(a => a.ToString())) + ")";
            Host.Natives.Add(call);
            switch (hash)
            {
                case Hash.DRAW_RECT:
                    return null;
                case Hash.SET_TEXT_COLOUR:
                    darkText = System.Convert.ToInt32(Arg(args, 0)) + System.Convert.ToInt32(Arg(args, 1)) + System.Convert.ToInt32(Arg(args, 2)) == 0;
                    return null;
                case Hash._ADD_TEXT_COMPONENT_STRING:
                    Host.Drawn.Add(darkText ? "[" + Arg(args, 0) + "]" : Arg(args, 0).ToString());
                    return null;
                case Hash._DRAW_TEXT:
                    return null;
            }
            if (!name.StartsWith("0x")) Host.Log("[native] " + call);
            switch (hash)
            {
                case Hash.GET_HASH_KEY:
                    return Joaat((string)Arg(args, 0));
                case Hash.GET_CLOSEST_VEHICLE:
                    var at = new Math.Vector3(Float(args, 0), Float(args, 1), Float(args, 2));
                    return Host.Entities.OfType<Vehicle>().Where(v => v.Position.DistanceTo(at) <= Float(args, 3))
                        .OrderBy(v => v.Position.DistanceTo(at)).FirstOrDefault();
                case Hash.SET_PED_TO_RAGDOLL:
                    ((Ped)Arg(args, 0)).IsRagdoll = true;
                    return null;
                case Hash.ATTACH_VEHICLE_TO_TOW_TRUCK:
                    ((Vehicle)Arg(args, 1)).AttachedTo = (Entity)Arg(args, 0);
                    return null;
                case Hash.TASK_START_SCENARIO_IN_PLACE:
                    ((Ped)Arg(args, 0)).Task.Set("scenario " + Arg(args, 1));
                    return null;
            }
            return null;
        }
    }
}
