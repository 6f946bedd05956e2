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
            // Each codelist/game node must hold name and gameid children; a missing one makes
            // SelectSingleNode return null and the loop throws.
            XmlNodeList cheats;
            XmlDocument Doc = new XmlDocument();
            Doc.XmlResolver = null;
            Doc.Load(Environment.CurrentDirectory + "/cheats.xml");
            cheats = Doc.SelectNodes("codelist/game");
            string game, nam, l;

            for (int i = 0; i <= cheats.Count - 1; i++)
            {
                nam = cheats[i].SelectSingleNode("name").InnerText;
                game = cheats[i].SelectSingleNode("gameid").InnerText;
                if (!Directory.Exists(Environment.CurrentDirectory + "/gamedb/")) Directory.CreateDirectory(Environment.CurrentDirectory + "/gamedb/");
                l = "";
                // Titles longer than 26 characters, so over 22 once the last four are dropped, get
                // the L_ prefix; a 30-character name keeps 26.
                if (nam.Length - 4 > 22)
                {
                    l = "L_";
                }
                // Names under four characters, or game IDs under four, make Substring throw.
                File.WriteAllText(Environment.CurrentDirectory + "/gamedb/" + l + game.Substring(0, 4) + ".txt", nam.Substring(0, nam.Length - 4));
                Console.WriteLine("Finished " + l + game + " (" + nam.Substring(0, nam.Length - 4) + ")");
            }
        }
    }
}
