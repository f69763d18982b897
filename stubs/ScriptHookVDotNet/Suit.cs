// Stands in for the game's script host: the members of its .NET API that the suit's joined attack
// routines (003_part/src/IronmanV.Suit.vb) call and the other stand-in files lack.
namespace GTA
{
    public partial class Tasks
    {
        // The game blends the tasks out; the in-memory world only keeps the current task.
        public void ClearAll() => Set("none");
    }
}
