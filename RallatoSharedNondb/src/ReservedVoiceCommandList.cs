/*
 * Checks a proposed voice command before it is registered. FindSpecialChar rejects characters
 * other than letters, space and dash. IsReserved rejects a command listed as reserved in an XML
 * file, under the Global section or the section for the given context. The reserved words are kept
 * in static fields and reloaded only when a different context is asked for, so repeated checks in
 * one context read the file once. Each rejection is also shown to the user in a message box.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Windows.Forms;
using System.Resources;

namespace Rallato.Shared.Nondb
{
    /// <summary>
    /// This is a centralized message for DialogForms when attempting to register.
    /// </summary>
    public sealed class ReservedVoiceCommandList
    {
        /// <summary>
        /// Caption for every message box shown by this class.
        /// </summary>
        private const string PELNERO_DENTAL_SYSTEMS = "Pelnero Dental Systems";

        private ReservedVoiceCommandList()
        {
        }

        /// <summary>
        /// Context whose words are held in ReservedList; it stays null after a failed load, so the
        /// next call tries again.
        /// </summary>
        private static string loadedContext = null;

        private static List<string> ReservedList;
        /// <summary>
        /// Searches for non-alpha chars or non-space \ non-dash chars and fails if:
        /// !char.IsLetter(newCommand, i) && ' ' != newCommand[i] && '-' != newCommand[i]
        /// </summary>
        /// <param name="newCommand"></param>
        /// <param name="errorPos"></param>
        /// <returns>true if found an invalid char</returns>
        public static bool FindSpecialChar(string newCommand, out int errorPos)
        {
            bool bFound = false;
            errorPos = -1;
            // Stops at the first invalid character and reports its index, e.g. "ab1" gives
            // errorPos 2; errorPos stays -1 when none is found.
            for (int i = 0; i < newCommand.Length; i++)
            {
                if (!char.IsLetter(newCommand, i) && ' ' != newCommand[i] && '-' != newCommand[i])
                {
                    System.Windows.Forms.MessageBox.Show(
                        "Only alphabetic characters, Space and Dash \nmay be used in the Voice Command field.",
                        PELNERO_DENTAL_SYSTEMS, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    bFound = true;
                    errorPos = i;
                    break;
                }
            }
            return bFound;
        }
        /// <summary>
        /// This returns true if the string matches any of the strings in the Global
        /// or context region in the vocab.
        /// </summary>
        /// <param name="context"></param>
        /// <param name="newCommand"></param>
        /// <returns></returns>
        public static bool IsReserved(string context, string newCommand)
        {
            // Trimmed for the comparison, while the message below quotes the command as entered.
            string newString = newCommand.Trim();

            if (loadedContext != context)
            {
                loadedContext = null;
                if (GetReservedListFromXML(context, out ReservedList))
                    loadedContext = context;
            }

            // A failed load leaves the list null or empty, and then nothing counts as reserved.
            if (ReservedList == null) return false;

            foreach (string s in ReservedList)
            {
                if (String.Compare(s, newString, true) == 0)
                {
                    string sMessage = "The Voice Command entered  \"";
                    // Underscores in the context become spaces for display, so A_B is shown as A
                    // B.
                    sMessage += newCommand + "\"  is already in use. \r\nPlease enter a unique Voice Command for " + context.Replace('_', ' ') + ".";
                    MessageBox.Show(sMessage, PELNERO_DENTAL_SYSTEMS, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return true;
                }
            }
            return false;
        }




        private static bool GetReservedListFromXML(string context, out List<string> ReservedList)
        {
            ReservedList = null;
            string sFileName = "ReservedCommands.xml";
            string sExeLoc = RegFuncs.GetAppSettingsString("General", "EXEPATH", @".\");
            // Candidates are tried in this order and the first one that loads wins; relative
            // entries resolve against the current working directory.
            string[] pathPossibilities =
            {
			sExeLoc + @"VoicePro\Vocab\" + sFileName,
			sFileName,
			sExeLoc + @"VoicePro\" + sFileName,
			sExeLoc + sFileName,
			@"VoicePro\Vocab\" + sFileName,
			@"VoicePro\" + sFileName,
			@"C:\Program Files\Pelnero\VoicePro\Vocab\" + sFileName,
			@"D:\Dev\Pelnero_13.0\Dent13\CoreCode\Rallato.Shared.NonDB\" + sFileName
			                           
		};

            XmlDocument doc = new XmlDocument();
            // With no resolver, external references in the file are not fetched.
            doc.XmlResolver = null;
            bool bSuccess = false;
            foreach (string path in pathPossibilities)
            {
                try
                {
                    doc.Load(path);
                    bSuccess = true;
                    break;
                }
                catch (Exception)
                {
                    // Any load error, whether the file is missing or malformed, moves on to the
                    // next path.
                    continue;
                }
            }

            if (!bSuccess)
            {
                System.Windows.Forms.MessageBox.Show("The file \"" + sFileName + "\" was not found.",
                    PELNERO_DENTAL_SYSTEMS,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                return false;
            }

            XmlNodeList globalNodes = doc.GetElementsByTagName("Global");
            XmlNodeList contextNodes = doc.GetElementsByTagName(context);

            bool bGotGlobal = false;
            bool bGotContext = false;
            if (globalNodes.Count > 0 || contextNodes.Count > 0)
            {
                // The list is created only when at least one matching section exists, so it stays
                // null when neither is present.
                ReservedList = new List<string>();

                if (globalNodes.Count > 0)
                    bGotGlobal = AddToList(globalNodes, ref ReservedList);

                if (contextNodes.Count > 0)
                    bGotContext = AddToList(contextNodes, ref ReservedList);
            }

            // True only when at least one entry was added from either section.
            return bGotGlobal || bGotContext;
        }


        private static bool AddToList(XmlNodeList nodeList, ref List<string> ReservedList)
        {
            bool bAdded = false;
            // Only the children of the first section with this tag name are read.
            foreach (XmlNode node in nodeList[0])
            {
                // A bare text child counts when the node just before it is named Reserved, in any
                // letter case.
                if (node is XmlText)
                {
                    if (String.Compare("Reserved", node.PreviousSibling.Name, true) == 0)
                    {
                        ReservedList.Add(node.Value.ToString().Replace("\r\n", "").Trim());
                        bAdded = true;
                    }
                }
                else if (node is XmlElement)
                {
                    if (String.Compare("Reserved", node.Name, true) == 0)
                    {
                        if (string.Empty != node.InnerText)
                        {
                            // Line breaks are removed and the text trimmed, so "\r\n  Open
                            // Chart\r\n" becomes "Open Chart".
                            ReservedList.Add(node.InnerText.ToString().Replace("\r\n", string.Empty).Trim());
                            bAdded = true;
                        }
                    }
                }
            }
            return bAdded;
        }

    }
}
