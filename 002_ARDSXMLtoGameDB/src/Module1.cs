/*
 * Reads cheats.xml from the working directory and, for each codelist/game entry, writes the name
 * minus its last four characters into gamedb/ under the first four characters of its gameid.
 */
using System;
using System.IO;
using System.Xml;

namespace ARDSXMLtoGameDB
{
    internal static class Module1
    {
        [STAThread]
        public static void Main()
        {
            XmlNodeList games;
            XmlDocument doc = new XmlDocument();
            // No resolver, so external DTDs or entities are not fetched.
            doc.XmlResolver = null;
            doc.Load(Environment.CurrentDirectory + "/cheats.xml");
            games = doc.SelectNodes("codelist/game");
            string gameId, name, prefix;

            for (int i = 0; i <= games.Count - 1; i++)
            {
                name = games[i].SelectSingleNode("name").InnerText;
                gameId = games[i].SelectSingleNode("gameid").InnerText;
                if (!Directory.Exists(Environment.CurrentDirectory + "/gamedb/")) Directory.CreateDirectory(Environment.CurrentDirectory + "/gamedb/");
                prefix = "";
                // The trimmed name length decides the prefix: a 30-character name gives 26, above
                // 22, so "L_".
                if (name.Length - 4 > 22)
                {
                    prefix = "L_";
                }
                // Entries sharing a four-character ID prefix overwrite the same file.
                File.WriteAllText(Environment.CurrentDirectory + "/gamedb/" + prefix + gameId.Substring(0, 4) + ".txt", name.Substring(0, name.Length - 4));
                Console.WriteLine("Finished " + prefix + gameId + " (" + name.Substring(0, name.Length - 4) + ")");
            }
        }
    }
}
