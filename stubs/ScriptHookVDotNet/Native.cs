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
        GET_GROUND_Z_FOR_3D_COORD = 0xC906A7DAB05C8D2B,
        GET_HASH_KEY = 0xD24D37CC275948CC,
        IS_CONTROL_JUST_PRESSED = 0x580417101DDB492F,
        IS_CONTROL_PRESSED = 0xF3A21BCD95725A4A,
        SET_AUDIO_FLAG = 0xB9EFD5C25018725A,
        SET_PED_TO_RAGDOLL = 0xAE99FB955581844A,
        TASK_START_SCENARIO_IN_PLACE = 0x142A02425FF02BD9,
        _PLAY_AMBIENT_SPEECH1 = 0x8E04FEDD28D42462,
        // Text and rectangle drawing, which the host turns into the frame's drawn lines.
        DRAW_RECT = 0x3A618A217E5154F0,
        SET_TEXT_COLOUR = 0xBE6B23FFA53FB442,
        _ADD_TEXT_COMPONENT_STRING = 0x6C188BE134E074AA,
        _DRAW_TEXT = 0xCD015E5BB0D96A57,
        // IronmanV (003).
        ADD_OWNED_EXPLOSION = 0x172AA1B624FA1013,
        APPLY_PED_DAMAGE_PACK = 0x46DF918788CB093F,
        ATTACH_CAM_TO_ENTITY = 0xFEDB7D269E8C60E3,
        ATTACH_ENTITY_TO_ENTITY = 0x6B9BBD38AB0796DF,
        CLEAR_PED_LAST_DAMAGE_BONE = 0x8EF6B7AC68E2F01B,
        CLEAR_TIMECYCLE_MODIFIER = 0x0F07E7745A236711,
        DISABLE_ALL_CONTROL_ACTIONS = 0x5F4B6931816E599B,
        DRAW_MARKER = 0x28477EC23D892089,
        DRAW_SPRITE = 0xE7FFAE5EBF23D890,
        GET_BLIP_INFO_ID_COORD = 0xFA7C7F0AADF25D09,
        GET_ENTITY_ALPHA = 0x5A47B3B5E63E94C6,
        GET_ENTITY_ANIM_CURRENT_TIME = 0x346D81500D088F42,
        GET_FIRST_BLIP_INFO_ID = 0x1BEDE233E6CD2A1F,
        GET_FOLLOW_PED_CAM_VIEW_MODE = 0x8D4D46230B2C353A,
        GET_NEXT_BLIP_INFO_ID = 0x14F96AA50D6FBEA7,
        GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS = 0x1899F328B0E12848,
        GET_PED_BONE_COORDS = 0x17C07FC640E86B4E,
        GET_PED_BONE_INDEX = 0x3F428D08BE5AAE31,
        GET_PED_LAST_DAMAGE_BONE = 0xD75960F6BD9EA49C,
        GET_SOUND_ID = 0x430386FE9BF80B45,
        GIVE_WEAPON_TO_PED = 0xBF0FD6E56C964FCB,
        HAS_ENTITY_COLLIDED_WITH_ANYTHING = 0x8BAD02F0368D9E14,
        IS_ENTITY_PLAYING_ANIM = 0x1F0B79228E461EC9,
        IS_EXPLOSION_IN_SPHERE = 0xAB0F816885B0E483,
        PLAY_PAIN = 0xBC9AE166038A5CEC,
        PLAY_SOUND_FROM_COORD = 0x8D8686B622B88120,
        PLAY_SOUND_FROM_ENTITY = 0xE65F427EB70AB1ED,
        REQUEST_ANIM_DICT = 0xD3BD40951412FEF6,
        REQUEST_WEAPON_ASSET = 0x5443438F033E29C3,
        SET_ENTITY_ALPHA = 0x44A0870B7E92D7C0,
        SET_ENTITY_ANIM_CURRENT_TIME = 0x4487C259F0F70977,
        SET_ENTITY_ANIM_SPEED = 0x28D1A16553C51776,
        SET_ENTITY_COLLISION = 0x1A9205C1B9EE827F,
        SET_ENTITY_MAX_SPEED = 0x0E46A3FCBDE2A1B1,
        SET_ENTITY_PROOFS = 0xFAEE099C6F890BB8,
        SET_ENTITY_RECORDS_COLLISIONS = 0x0A50A1EEDAD01E65,
        SET_FOLLOW_PED_CAM_VIEW_MODE = 0x5A4F9EDF1673F704,
        SET_OBJECT_PHYSICS_PARAMS = 0xF6DF6E90DE7DF90F,
        SET_PED_ARMOUR = 0xCEA04D83135264CC,
        SET_PED_CAN_BE_TARGETTED = 0x63F58F7C80513AAD,
        SET_PED_CAN_EVASIVE_DIVE = 0x6B7A646C242A7059,
        SET_PED_CAN_LEG_IK = 0x73518ECE2485412B,
        SET_PED_CAN_PLAY_AMBIENT_ANIMS = 0x6373D1349925A70E,
        SET_PED_CAN_RAGDOLL_FROM_PLAYER_IMPACT = 0xDF993EE5E90ABA25,
        SET_PED_COMBAT_ABILITY = 0xC7622C0D36B2FDA8,
        SET_PED_COMBAT_ATTRIBUTES = 0x9F7794730795E019,
        SET_PED_COMBAT_MOVEMENT = 0x4D9CA1009AFBD057,
        SET_PED_DEFAULT_COMPONENT_VARIATION = 0x45EEE61580806D63,
        SET_PED_DIES_INSTANTLY_IN_WATER = 0xEEB64139BA29A7CF,
        SET_PED_DIES_IN_WATER = 0x56CEF0AC79073BDE,
        SET_PED_DIES_WHEN_INJURED = 0x5BA7919BED300023,
        SET_PED_GENERATES_DEAD_BODY_EVENTS = 0x7FB17BA2E7DECA5B,
        SET_PED_MAX_HEALTH = 0xF5F6378C4F3419D3,
        SET_PED_SUFFERS_CRITICAL_HITS = 0xEBD76F2359F190AC,
        SET_PLAYER_MODEL = 0x00A1CADD00108836,
        SET_NIGHTVISION = 0x18F621F7A5B1F85D,
        SET_SEETHROUGH = 0x7E08924259E08CE0,
        SET_TEXT_CENTRE = 0xC02F4DBFB51D988B,
        SET_TEXT_DROPSHADOW = 0x465C84BC39F1C351,
        SET_TEXT_EDGE = 0x441603240D202FA6,
        SET_TEXT_FONT = 0x66E0276CC5F6B9DA,
        SET_TEXT_SCALE = 0x07C837F9A01C34C9,
        SET_TIMECYCLE_MODIFIER = 0x2C933ABF17A1DF41,
        SET_TIMECYCLE_MODIFIER_STRENGTH = 0x82E7FFCD5B2326B3,
        SET_TIME_SCALE = 0x1D408577D440E81E,
        SHOOT_SINGLE_BULLET_BETWEEN_COORDS = 0x867654CBC7606F2C,
        START_PARTICLE_FX_LOOPED_ON_PED_BONE = 0xF28DA9F38CD1787C,
        START_PARTICLE_FX_NON_LOOPED_ON_ENTITY = 0x0D53A3B8DA0809D2,
        START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE = 0x0E7E72961BA18619,
        STOP_PARTICLE_FX_LOOPED = 0x8F75998877616996,
        STOP_SOUND = 0xA3B0C41BA5CC0BB5,
        TASK_LEAVE_VEHICLE = 0xD3DBCE61A490BE02,
        TASK_PLAY_ANIM = 0xEA47FE3719165B94,
        _SET_TEXT_ENTRY = 0x25FBB336DF1804CB,
        _WORLD3D_TO_SCREEN2D = 0x34E82F05DF2974F5,
    }

    public enum WeaponHash : uint
    {
        Unarmed = 2725352035,
        AdvancedRifle = 2937143193,
        Pistol = 453432689,
    }

    public sealed class InputArgument
    {
        internal readonly object Value;
        public InputArgument(object value) { Value = value; }

        public static implicit operator InputArgument(byte value) => new InputArgument(value);
        public static implicit operator InputArgument(int value) => new InputArgument(value);
        public static implicit operator InputArgument(uint value) => new InputArgument(value);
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

        /// <summary>
        /// Runs no game code: every call is recorded in Host.Natives, named calls outside the
        /// drawing group are also logged, and a result comes only from the cases below or from
        /// IronmanNatives.Answer.
        /// </summary>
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
                    // The text goes to Host.Drawn at once; the game shows a text component only
                    // when _DRAW_TEXT follows.
                    Host.Drawn.Add(darkText ? "[" + Arg(args, 0) + "]" : Arg(args, 0).ToString());
                    return null;
                case Hash._DRAW_TEXT:
                case Hash.SET_TEXT_FONT:
                case Hash.SET_TEXT_SCALE:
                case Hash.SET_TEXT_CENTRE:
                case Hash.SET_TEXT_DROPSHADOW:
                case Hash.SET_TEXT_EDGE:
                case Hash._SET_TEXT_ENTRY:
                // These calls do nothing here, so font, scale, centring, shadow and edge never
                // reach Host.Drawn, and DISABLE_ALL_CONTROL_ACTIONS has no effect.
                case Hash.DISABLE_ALL_CONTROL_ACTIONS:
                    return null;
                case Hash.DRAW_MARKER:
                    // Only the position, arguments 1 to 3, is read; marker type, size and colour
                    // are ignored.
                    Host.Drawn.Add("marker at " + new Math.Vector3(Float(args, 1), Float(args, 2), Float(args, 3)));
                    return null;
                case Hash.DRAW_SPRITE:
                    Host.Drawn.Add("sprite " + Arg(args, 0));
                    return null;
            }
            if (!name.StartsWith("0x")) Host.Log("[native] " + call);
            switch (hash)
            {
                case Hash.GET_HASH_KEY:
                    return Joaat((string)Arg(args, 0));
                case Hash.GET_CLOSEST_VEHICLE:
                    var at = new Math.Vector3(Float(args, 0), Float(args, 1), Float(args, 2));
                    // The model and flags arguments are ignored, so the nearest vehicle of any
                    // model within the radius is returned.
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
            return IronmanNatives.Answer(hash, args);
        }
    }
}
