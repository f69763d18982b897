/*
 * Gives every test a reset Host, with output captured in a StringWriter, and a temporary folder
 * holding an empty scripts folder as the working folder. Tests run one at a time because both are
 * process-wide. Dispose restores the folder and the console output.
 */
using System;
using System.IO;
using GTA;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// A fresh game folder and world for each test, with the scripts loaded as the runner loads them.
public abstract class Game : IDisposable
{
    protected readonly StringWriter Output = new StringWriter();
    readonly string previousFolder = Environment.CurrentDirectory;

    protected Game()
    {
        Host.Reset();
        Host.Output = Output;
        string folder = Path.Combine(Path.GetTempPath(), "game-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(folder, "scripts"));
        Environment.CurrentDirectory = folder;
    }

    /// <summary>
    /// The path is relative, so the file lands in this test's scripts folder.
    /// </summary>
    protected void Ini(string name, string text) => File.WriteAllText(Path.Combine("scripts", name), text);

    protected void Start(Type script) => Host.Load(script.Assembly.Location);

    protected void Run(params string[] commands)
    {
        foreach (string command in commands) Runner.Execute(command);
    }

    public void Dispose()
    {
        Environment.CurrentDirectory = previousFolder;
        Host.Output = Console.Out;
    }
}
