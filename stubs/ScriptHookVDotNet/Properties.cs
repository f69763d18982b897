// Stands in for the game's script host: lets the runner reach the host's internals.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Runner")]
