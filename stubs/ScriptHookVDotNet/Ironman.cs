// Stands in for the game's script host: the members of its .NET API that IronmanV (003) calls, on the
// in-memory world of Host, whose ground is flat at height 0. Props, cameras and blips are plain objects;
// attaching, hiding, health and positions change the world; everything else that the game would draw or
// play is printed.
using System;
using System.Collections.Generic;
using System.Linq;
using GTA.Math;
using GTA.Native;

namespace GTA.Math
{
    public partial struct Vector2
    {
        public float X, Y;
        public Vector2(float x, float y) { X = x; Y = y; }
        public static Vector2 operator +(Vector2 a, Vector2 b) => new Vector2(a.X + b.X, a.Y + b.Y);
        public static Vector2 operator -(Vector2 a, Vector2 b) => new Vector2(a.X - b.X, a.Y - b.Y);
        public static Vector2 operator *(Vector2 v, float s) => new Vector2(v.X * s, v.Y * s);
    }

    public partial struct Vector3
    {
        static readonly Random random = new Random();
        public static Vector3 WorldUp => new Vector3(0, 0, 1);
        public static Vector3 WorldDown => new Vector3(0, 0, -1);
        public static Vector3 WorldNorth => new Vector3(0, 1, 0);
        public static Vector3 WorldEast => new Vector3(1, 0, 0);
        public static Vector3 RelativeFront => new Vector3(0, 1, 0);
        public static Vector3 RelativeBack => new Vector3(0, -1, 0);
        public static Vector3 RelativeRight => new Vector3(1, 0, 0);
        public static Vector3 RelativeLeft => new Vector3(-1, 0, 0);
        public static Vector3 RelativeTop => new Vector3(0, 0, 1);

        public float LengthSquared() => X * X + Y * Y + Z * Z;

        public static Vector3 Normalize(Vector3 v)
        {
            float length = v.Length();
            return length == 0 ? Zero : v * (1 / length);
        }

        // A random point on the horizontal circle of the given radius around this one.
        public Vector3 Around(float distance)
        {
            double angle = random.NextDouble() * 2 * System.Math.PI;
            return this + new Vector3((float)System.Math.Cos(angle) * distance, (float)System.Math.Sin(angle) * distance, 0);
        }
    }
}

namespace GTA
{
    public enum Bone { SKEL_ROOT = 0, SKEL_Head = 31086, SKEL_R_Foot = 52301, SKEL_L_Foot = 14201, SKEL_R_Hand = 57005 }
    public enum BlipColor { White = 0, Red = 1, Green = 2, Blue = 3 }
    public enum CameraShake { SmallExplosion = 2, LargeExplosion = 4, SkyDiving = 8 }
    public enum ExplosionType { Car = 7 }
    public enum IntersectOptions { Everything = -1 }
    public enum VehicleWindow { FrontRightWindow = 1, FrontLeftWindow = 0, BackRightWindow = 3, BackLeftWindow = 2 }
    public enum VehicleDoor { }

    public partial class Prop : Entity
    {
        public Prop(Model model, Vector3 position) : base(model, position) { }
    }

    public partial class Entity
    {
        public Vector3 Rotation { get; set; }
        public int MaxHealth { get; set; } = 200;
        public bool IsDead => Health <= 0;
        public bool IsAlive => !IsDead;
        public bool FreezePosition { get; set; }
        public bool IsInvincible { get; set; }
        /// <summary>
        /// Fixed in this stub: never in the air or in water and always on screen, whereas the game
        /// reports the entity's actual state.
        /// </summary>
        public bool IsInAir => false;
        public bool IsInWater => false;
        public bool IsOnScreen => true;
        internal int Alpha = 255;
        public Entity AttachedTo { get; internal set; }
        internal int AttachedBone;
        internal Vector3 AttachOffset;
        internal bool Deleted;

        public bool Exists() => !Deleted;

        public Blip AddBlip() => new Blip(this);

        public void ApplyForce(Vector3 direction, Vector3 rotation) => ApplyForce(direction);

        public void AttachTo(Entity target, int boneIndex) => AttachTo(target, boneIndex, Vector3.Zero, Vector3.Zero);

        /// <summary>
        /// Sets the position once to the target's position plus the offset, without turning the
        /// offset by the target's heading, and never follows the target afterwards; in the game an
        /// attached entity moves with its target.
        /// </summary>
        public void AttachTo(Entity target, int boneIndex, Vector3 offset, Vector3 rotation)
        {
            AttachedTo = target;
            AttachedBone = boneIndex;
            AttachOffset = offset;
            Position = target.Position + offset;
            Rotation = rotation;
            Host.Log($"[world] {this} attached to {target} at bone {boneIndex} offset {offset} rotation {rotation}");
        }

        public void Detach()
        {
            if (AttachedTo is null) return;
            Host.Log($"[world] {this} detached from {AttachedTo}");
            AttachedTo = null;
        }

        public bool IsAttached() => !(AttachedTo is null);

        public void Delete()
        {
            Detach();
            Deleted = true;
            Host.Entities.Remove(this);
            Host.Log($"[world] {this} deleted");
        }

        public Vector3 GetOffsetInWorldCoords(Vector3 offset) => Position + RightVector * offset.X + ForwardVector * offset.Y + new Vector3(0, 0, offset.Z);

        public Vector3 GetOffsetFromWorldCoords(Vector3 worldPos)
        {
            Vector3 d = worldPos - Position;
            return new Vector3(d.X * RightVector.X + d.Y * RightVector.Y, d.X * ForwardVector.X + d.Y * ForwardVector.Y, d.Z);
        }

        /// <summary>
        /// Touching here means positions less than 1 apart; the game tests the entities' collision
        /// shapes.
        /// </summary>
        public bool IsTouching(Entity other) => !(other is null) && Position.DistanceTo(other.Position) < 1f;
    }

    public partial class Ped
    {
        public bool IsGettingUp => false;
        public bool IsGettingIntoAVehicle => false;
        public bool CanRagdoll { get; set; } = true;
        public int Armor { get; set; }

        public void Kill() { Health = 0; Host.Log($"[world] {this} killed"); }

        /// <summary>
        /// The bone is ignored here and the ped's position is used; the game gives the bone's own
        /// position.
        /// </summary>
        public Vector3 GetBoneCoord(Bone bone) => Position;
        public Vector3 GetBoneCoord(Bone bone, Vector3 offset) => Position + offset;
    }

    public partial class Vehicle
    {
        public void SmashWindow(VehicleWindow window) => Host.Log($"[world] {this} window {window} smashed");
        public void BreakDoor(VehicleDoor door) => Host.Log($"[world] {this} door {(int)door} broken");
        /// <summary>
        /// The seat is ignored: the first ped in Host.Entities riding this vehicle is returned,
        /// whereas the game gives the ped on that seat.
        /// </summary>
        public Ped GetPedOnSeat(VehicleSeat seat) => Host.Entities.OfType<Ped>().FirstOrDefault(p => p.CurrentVehicle == this);
    }

    public sealed partial class Player
    {
        public static implicit operator InputArgument(Player value) => new InputArgument(value);
        public bool CanControlCharacter { get; set; } = true;
    }

    public partial struct Model
    {
        /// <summary>
        /// Requesting does nothing here and every model counts as loaded, one unit in each
        /// dimension, and neither helicopter nor plane; the game streams and describes the real
        /// model.
        /// </summary>
        public void Request() { }
        public bool IsLoaded => true;
        public Vector3 GetDimensions() => new Vector3(1, 1, 1);
        public bool IsHelicopter => false;
        public bool IsPlane => false;
        public static bool operator ==(Model a, Model b) => a.Hash == b.Hash;
        public static bool operator !=(Model a, Model b) => a.Hash != b.Hash;
        public override bool Equals(object obj) => obj is Model m && m.Hash == Hash;
        public override int GetHashCode() => Hash;
    }

    public sealed partial class Camera
    {
        public static implicit operator InputArgument(Camera value) => new InputArgument(value);
        static int nextHandle = 1;
        public int Handle { get; } = nextHandle++;
        public Vector3 Position { get; set; }
        public Vector3 Rotation { get; set; }
        internal float FieldOfView;
        public bool IsActive { get; set; } = true;

        public void AttachTo(Entity target, int boneIndex, Vector3 offset)
        {
            Position = target.Position + offset;
            Host.Log($"[camera] #{Handle} attached to {target} at bone {boneIndex} offset {offset}");
        }

        public void PointAt(Entity target) => Host.Log($"[camera] #{Handle} points at {target}");

        public void Destroy()
        {
            IsActive = false;
            Host.Log($"[camera] #{Handle} destroyed");
        }
    }

    public sealed partial class Blip
    {
        public Entity Entity { get; }
        BlipColor color;
        internal Blip(Entity entity) { Entity = entity; Host.Log($"[blip] on {entity}"); }
        public BlipColor Color { get => color; set { color = value; Host.Log($"[blip] on {Entity} colour {value}"); } }
        public float Scale { get; set; } = 1;
        public bool IsFriendly { get; set; }
        public void Remove() { Host.Log($"[blip] on {Entity} removed"); }
    }

    public static partial class World
    {
        public static Camera RenderingCamera { get; set; }

        public static Prop CreateProp(Model model, Vector3 position, bool dynamic, bool placeOnGround) => Created(new Prop(model, position));

        public static Camera CreateCamera(Vector3 position, Vector3 rotation, float fov)
        {
            var camera = new Camera { Position = position, Rotation = rotation, FieldOfView = fov };
            Host.Log($"[camera] #{camera.Handle} created at {position}");
            return camera;
        }

        // The street network is not modelled: the nearest street point is the position itself.
        public static Vector3 GetNextPositionOnStreet(Vector3 position) => position;

        // The first entity (other than ignore) whose position lies within radius of the segment.
        public static RaycastResult RaycastCapsule(Vector3 from, Vector3 to, float radius, IntersectOptions options, Entity ignore)
        {
            Vector3 d = to - from;
            float len2 = d.LengthSquared();
            // Entities are points at their Position here, not shapes as in the game; props are
            // never hit and options is ignored. t is the clamped projection onto the segment, and
            // the least t wins. From (0,0,0) to (10,0,0), an entity at (4,1,0) gets t 0.4 and
            // distance 1, a hit for a radius of 1 or more.
            var hits = Host.Entities.Where(e => e != ignore && !(e is Prop)).Select(e =>
            {
                float t = len2 == 0 ? 0 : System.Math.Max(0, System.Math.Min(1, ((e.Position.X - from.X) * d.X + (e.Position.Y - from.Y) * d.Y + (e.Position.Z - from.Z) * d.Z) / len2));
                return new { e, t, dist = e.Position.DistanceTo(from + d * t) };
            }).Where(h => h.dist <= radius).OrderBy(h => h.t).FirstOrDefault();
            return hits == null ? new RaycastResult() : new RaycastResult { HitEntity = hits.e };
        }

        /// <summary>
        /// Only prints; unlike the game's explosion, it damages and pushes nothing.
        /// </summary>
        public static void AddOwnedExplosion(Ped owner, Vector3 position, ExplosionType type, float radius, float cameraShake) =>
            Host.Log($"[world] explosion {type} at {position} radius {radius} by {owner}");

        public static Ped[] GetNearbyPeds(Vector3 position, float radius) =>
            Host.Entities.OfType<Ped>().Where(p => p.Position.DistanceTo(position) <= radius).ToArray();

        public static Prop[] GetNearbyProps(Vector3 position, float radius) =>
            Host.Entities.OfType<Prop>().Where(p => p.Position.DistanceTo(position) <= radius).ToArray();
    }

    public struct RaycastResult
    {
        public bool DitHitEntity => !(HitEntity is null);
        public Entity HitEntity { get; internal set; }
    }

    public partial class Tasks
    {
        public void ClearSecondary() => Set("clear secondary");
        public void ClearAnimation(string animDict, string animName)
        {
            IronmanNatives.ClearAnimation(ped, animDict, animName);
            Set($"clear animation {animDict} {animName}");
        }
    }

    public sealed partial class WeaponCollection
    {
        public Weapon this[WeaponHash hash] => Carried.FirstOrDefault(w => w.Hash == hash) ?? new Weapon(hash);
        public void Select(Weapon weapon) => Select(weapon.Hash, true);
    }

    public static partial class GameplayCamera
    {
        public static void Shake(CameraShake type, float amplitude) => Host.Log($"[camera] shake {type} {amplitude}");
        public static void StopShaking() => Host.Log("[camera] stop shaking");
        public static Vector3 Position => Game.Player.Character.Position + new Vector3(0, -4, 1);
        public static Vector3 Rotation => new Vector3(0, 0, Game.Player.Character.Heading);
    }

    public static partial class Game
    {
        /// <summary>
        /// Fixed in this stub; the game reports the actual screen resolution.
        /// </summary>
        public static System.Drawing.Size ScreenResolution => new System.Drawing.Size(1280, 720);
        // ControlKey, ShiftKey and Menu stand for either the left or the right key, as on Windows.
        public static bool IsKeyPressed(System.Windows.Forms.Keys key)
        {
            switch (key)
            {
                case System.Windows.Forms.Keys.ControlKey: return Host.HeldKeys.Overlaps(new[] { key, System.Windows.Forms.Keys.LControlKey, System.Windows.Forms.Keys.RControlKey });
                case System.Windows.Forms.Keys.ShiftKey: return Host.HeldKeys.Overlaps(new[] { key, System.Windows.Forms.Keys.LShiftKey, System.Windows.Forms.Keys.RShiftKey });
                case System.Windows.Forms.Keys.Menu: return Host.HeldKeys.Overlaps(new[] { key, System.Windows.Forms.Keys.LMenu, System.Windows.Forms.Keys.RMenu });
            }
            return Host.HeldKeys.Contains(key);
        }
        public static void FadeScreenIn(int ms) => Host.Log($"[screen] fade in {ms}");
        public static void FadeScreenOut(int ms) => Host.Log($"[screen] fade out {ms}");
    }
}

namespace GTA.Native
{
    // The natives whose result or effect IronmanV reads, answered from the world.
    static class IronmanNatives
    {
        static int viewMode = 1, nextSoundId = 1, nextFxHandle = 1;

        // The game's keyboard binding of the controls IronmanV reads (on foot).
        static readonly Dictionary<int, System.Windows.Forms.Keys> Keyboard = new Dictionary<int, System.Windows.Forms.Keys>
        {
            [22] = System.Windows.Forms.Keys.Space, [24] = System.Windows.Forms.Keys.LButton,
            [25] = System.Windows.Forms.Keys.RButton, [26] = System.Windows.Forms.Keys.C, [32] = System.Windows.Forms.Keys.W,
            [33] = System.Windows.Forms.Keys.S, [34] = System.Windows.Forms.Keys.A, [35] = System.Windows.Forms.Keys.D,
            [47] = System.Windows.Forms.Keys.G, [140] = System.Windows.Forms.Keys.R,
        };

        static Entity E(InputArgument[] args, int i) => args[i].Value as Entity;
        static float F(InputArgument[] args, int i) => System.Convert.ToSingle(args[i].Value, System.Globalization.CultureInfo.InvariantCulture);
        static Vector3 V(InputArgument[] args, int i) => new Vector3(F(args, i), F(args, i + 1), F(args, i + 2));

        // Animations play in game time: a clip lasts one second at speed 1 and is over at time 1.
        sealed class Anim { public int Start; public float Speed = 1, From; public float Time => System.Math.Min(1, From + (Host.GameTime - Start) * Speed / 1000f); }
        static readonly Dictionary<string, Anim> anims = new Dictionary<string, Anim>();

        static string AnimKey(InputArgument[] args) => (E(args, 0)?.Handle ?? 0) + "/" + args[1].Value + "/" + args[2].Value;

        internal static void ClearAnimation(Ped ped, string dict, string name) => anims.Remove(ped.Handle + "/" + dict + "/" + name);

        static void Rebase(InputArgument[] args, float? speed, float? time)
        {
            if (!anims.TryGetValue(AnimKey(args), out Anim a)) return;
            float now = a.Time;
            a.From = time ?? now; a.Start = Host.GameTime; a.Speed = speed ?? a.Speed;
        }

        internal static object Answer(Hash hash, InputArgument[] args)
        {
            switch (hash)
            {
                case Hash.TASK_PLAY_ANIM:
                    anims[AnimKey(args)] = new Anim { Start = Host.GameTime };
                    if (E(args, 0) is Ped ped) ped.Task.Set($"play {args[1].Value} {args[2].Value}");
                    return null;
                case Hash.IS_ENTITY_PLAYING_ANIM:
                    // Ends at time 1 whatever flags TASK_PLAY_ANIM was given, so no clip loops
                    // here, while the game loops clips played with its looping flag.
                    return anims.TryGetValue(AnimKey(args), out Anim playing) && playing.Time < 1;
                case Hash.GET_ENTITY_ANIM_CURRENT_TIME:
                    return anims.TryGetValue(AnimKey(args), out Anim current) ? current.Time : 0f;
                case Hash.SET_ENTITY_ANIM_SPEED:
                    Rebase(args, F(args, 3), null);
                    return null;
                case Hash.SET_ENTITY_ANIM_CURRENT_TIME:
                    Rebase(args, null, F(args, 3));
                    return null;
                case Hash.GET_ENTITY_ALPHA:
                    return E(args, 0)?.Alpha ?? 0;
                case Hash.SET_ENTITY_ALPHA:
                    if (E(args, 0) is Entity e) e.Alpha = System.Convert.ToInt32(args[1].Value);
                    return null;
                case Hash.ATTACH_ENTITY_TO_ENTITY:
                    E(args, 0)?.AttachTo(E(args, 1), System.Convert.ToInt32(args[2].Value), V(args, 3), V(args, 6));
                    return null;
                case Hash.GET_PED_BONE_INDEX:
                    // Returns the bone id unchanged, whereas the game maps it to the ped's bone
                    // index.
                    return System.Convert.ToInt32(args[1].Value);
                case Hash.GET_FOLLOW_PED_CAM_VIEW_MODE:
                    return viewMode;
                case Hash.SET_FOLLOW_PED_CAM_VIEW_MODE:
                    viewMode = System.Convert.ToInt32(args[0].Value);
                    return null;
                case Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS:
                    return E(args, 0)?.GetOffsetInWorldCoords(V(args, 1)) ?? Vector3.Zero;
                case Hash.GET_PED_BONE_COORDS:
                    return (E(args, 0)?.Position ?? Vector3.Zero) + V(args, 2);
                case Hash.GET_SOUND_ID:
                    return nextSoundId++;
                case Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE:
                    return nextFxHandle++;
                // A contact is another free entity (attached ones move with what they hang on) within touching distance.
                case Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING:
                    return E(args, 0) is Entity hit && Host.Entities.Any(o => o != hit && o.AttachedTo is null && hit.AttachedTo != o && o.IsTouching(hit));
                case Hash.GET_GROUND_Z_FOR_3D_COORD:
                    ((OutputArgument)args[3].Value).Result = 0f;
                    return true;
                case Hash.IS_CONTROL_PRESSED:
                    return Keyboard.TryGetValue(System.Convert.ToInt32(args[1].Value), out var held) && Host.HeldKeys.Contains(held);
                case Hash.IS_CONTROL_JUST_PRESSED:
                    return Keyboard.TryGetValue(System.Convert.ToInt32(args[1].Value), out var key) && Host.HeldKeys.Contains(key) && !Host.HeldLastFrame.Contains(key);
            }
            // Any other native answers null with no effect here, whereas the game would run it.
            return null;
        }
    }

    public sealed class OutputArgument
    {
        internal object Result;
        public T GetResult<T>() => Result is T value ? value : default(T);
        public static implicit operator InputArgument(OutputArgument value) => new InputArgument(value);
    }
}
