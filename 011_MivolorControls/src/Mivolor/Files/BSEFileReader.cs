using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml;

using CALTALOR.UI.Controls;

using Mivolor.Controls;

namespace Mivolor.Files {
	/// <summary>
	/// Reads the page list of a .bse export on a background worker and reports progress through the
	/// passed WorkerInfos; returns null after showing any error.
	/// </summary>
	public class BSEFileReader {

		#region Methods

		public static LinkedList<FileImage> ReadBSE(object p_WorkerInfos, DoWorkEventArgs e) {

			try {
				WorkerInfos l_WorkerInfos = p_WorkerInfos as WorkerInfos;

				LinkedList<FileImage> LLFile;

				// zuerst alle Seiten in der .bse-Datei finden:
				// Die Seiten sind in <fileset><file>-Blöcken gespeichert, wobei <file> mit File_Type="BS_PAGE" oder "BS_FSPAGE" beginnen.
				// Die Seiten bzw. in diesen Blöcken zusätzlich zum Dateinamen noch der relative Pfad gespeichert, die Dateien selbst
				// und auch die relativen Pfade werden aber alle in einem Ordner abgelegt => abgesehen von dieser Einschränkung sind
				// die Pfade für uns unerheblich.

				XmlDocument l_XmlDoc = new XmlDocument();
				// The .bse name is appended to FilePath with a backslash separator.
				l_XmlDoc.Load(l_WorkerInfos.FilePath + @"\" + l_WorkerInfos.BSEFilePath);
				string l_Version;

				try {
					l_Version = l_XmlDoc.SelectSingleNode(@"/Bookscan/Version").InnerXml;
				} catch (Exception) { // falls es die Version nicht gibt, gehe von Version 1.0 aus
					l_Version = "1.0";
				}

				// auf alle Seiten zugreifen (2 Versionen)
				XmlNodeList l_XmlNodes = null;
				// Each known version keeps its fileset under a different parent node; any other
				// version string aborts the read.
				if (l_Version == "1.0")
					l_XmlNodes = l_XmlDoc.SelectNodes(@"/Bookscan/fileset/file[starts-with(@File_Type,'BS_')]");
				else if (l_Version == "1.1")
					l_XmlNodes = l_XmlDoc.SelectNodes(@"/Bookscan/BScompat_links/fileset/file[starts-with(@File_Type,'BS_')]");
				else if (l_Version == "1.2") 
					l_XmlNodes = l_XmlDoc.SelectNodes(@"/Bookscan/BSoutput_links/fileset/file[starts-with(@File_Type,'BS_')]");
				else
					throw new Exception("Unbekannte BSE-Version");

				// prüfe ob Seiten vorhanden
				if (l_XmlNodes.Count == 0)
					throw new Exception("Keine gültigen Bilddateien gefunden!");

				int l_CurrentProgress = 0;

				l_WorkerInfos.BackProgressChangedEvent(l_CurrentProgress);



				LLFile = new LinkedList<FileImage>();
				int l_Size = l_XmlNodes.Count;

				if (l_Size > 0) {
					ReaderProgressEventArgs l_ProgressArgs = new ReaderProgressEventArgs(@"E:\Documents\Universität\SE-PM\Software\04_Implementierung\Mivolor_Neu\Mivolor-Source\Trunk\Mivolor\Dateien\KA_101_F\KA_101F.cdx", 3, 0, 0);
					l_WorkerInfos.BackProgressEvent(l_ProgressArgs);
				}

				for (int _i = 0; _i < l_Size; ++_i) {
					// Progress runs from 100/size up to exactly 100 on the last page; for 4 pages
					// it reports 25, 50, 75, 100.
					int l_Value = (((_i + 1) * 100) / l_Size);
					l_WorkerInfos.BackProgressChangedEvent((l_Value));

					// Throws, and so returns null, if a file node lacks a Filename attribute or a
					// Relative_Path child.
					LLFile.AddLast(new FileImage(l_XmlNodes[_i].Attributes.GetNamedItem("Filename").Value.Trim(),
						l_XmlNodes[_i].SelectSingleNode(@"Relative_Path").InnerText));
				}

				// Set only after every page is added, so an early failure never sets it.
				l_WorkerInfos.BackTimerExit = true;
				return LLFile;

			} catch (Exception l_Exep) {
				MessageWindow.Show(l_Exep.Message.ToString());
			}
			return null;
		}

		#endregion Methods
	}
}
