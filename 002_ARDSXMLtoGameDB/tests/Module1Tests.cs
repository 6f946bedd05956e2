/*
 * Runs Module1.Main by reflection in a temporary folder holding a two-game cheats.xml, with
 * console output captured, then checks the gamedb files and log line it produces.
 */
using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace ARDSXMLtoGameDB.Tests
{
    public class Module1Tests
    {
        [Fact]
        public void MainWritesOneGameNameFilePerGame()
        {
            string previous = Environment.CurrentDirectory;
            // Main reads from the working directory, so the input goes into a fresh temp folder.
            string folder = Directory.CreateTempSubdirectory().FullName;
            File.WriteAllText(Path.Combine(folder, "cheats.xml"),
                "<codelist><game><name>Short Game (U)</name><gameid>ABCE 1234</gameid></game>" +
                "<game><name>A Really Long Game Title Here (E)</name><gameid>LONG 5678</gameid></game></codelist>");
            var output = new StringWriter();
            TextWriter console = Console.Out;
            try
            {
                Environment.CurrentDirectory = folder;
                Console.SetOut(output);
                // Invoking with null target and arguments needs Main public, static and
                // parameterless.
                Assembly.Load("ARDSXMLtoGameDB").GetType("ARDSXMLtoGameDB.Module1").GetMethod("Main").Invoke(null, null);
            }
            finally
            {
                // Restoring in finally stops a throwing Main leaking state into other tests.
                Console.SetOut(console);
                Environment.CurrentDirectory = previous;
            }
            Assert.Equal("Short Game", File.ReadAllText(Path.Combine(folder, "gamedb", "ABCE.txt")));
            // Only the second game's expected name gets an L_ prefix.
            Assert.Equal("A Really Long Game Title Here", File.ReadAllText(Path.Combine(folder, "gamedb", "L_LONG.txt")));
            Assert.Equal(2, Directory.GetFiles(Path.Combine(folder, "gamedb")).Length);
            Assert.Contains("Finished L_LONG 5678 (A Really Long Game Title Here)", output.ToString());
            // Cleanup runs only after every assertion passes.
            Directory.Delete(folder, true);
        }
    }
}
