/*
 * Makes a cleaned copy of an open Excel workbook through NetOffice. The workbook is saved under a
 * free "clean" name next to the local copy of the original. RemoveAll also deletes the ModelMaker
 * custom XML part. The copy is then saved, closed and reopened from its new path, with screen
 * updating off during the work. Excel's SaveAs retargets the open workbook, so the later save and
 * deletion act on the clean copy and leave the original file untouched on disk.
 */
using ModelMaker;
using NetOffice.ExcelApi;
using NetOffice.ExcelApi.Enums;
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using NetOffice.OfficeApi;

namespace ModelMaker
{
    public class Scrubber
    {
        private Workbook _fileToScrub;
        public Scrubber(Workbook fileToScrub)
        {
            this._fileToScrub = fileToScrub;
        }

        public void RemoveLabels()
        {
            NetOffice.ExcelApi.Application xlapp = _fileToScrub.Application;
            xlapp.ScreenUpdating = false;
            saveAsClean(_fileToScrub);
            saveCloseAndReopen(_fileToScrub);
            xlapp.ScreenUpdating = true;
        }
        public bool RemoveAll()// saves a clean copy, removes the custom XML, then saves and reopens it
        {
            // Returns false without touching Excel when there is no workbook or application, and
            // true only after the clean copy has been saved.
            if (_fileToScrub == null)
                return false;
            NetOffice.ExcelApi.Application xlapp = _fileToScrub.Application;
            if (xlapp == null)
                return false;
            xlapp.ScreenUpdating = false;
            // The XML is deleted only after SaveAs succeeds, so the deletion is saved into the
            // clean copy and not the original.
            if (saveAsClean(_fileToScrub))
            {
                removeXML(_fileToScrub);
                saveCloseAndReopen(_fileToScrub);
            }
            else
            {
                xlapp.ScreenUpdating = true;
                Messaging.ShowAlert("There was a problem saving this file. It has not been cleaned", MsgBoxStyle.Exclamation);
                return false;
            }
            xlapp.ScreenUpdating = true;
            return true;
        }

        private static void saveCloseAndReopen(Workbook pFile)
        {
            NetOffice.ExcelApi.Application xlapp = pFile.Application;
            pFile.Save();
            // The name is read before Close, because the workbook object can't be used once it is
            // closed.
            string fName = pFile.FullName;
            pFile.Close(false);
           ExcelManager.ExcelFormatter.tryOpen(xlapp, fName);
        }

        /// <summary>
        /// Built from the local path returned for the workbook's FullName. "Book.xlsx" becomes
        /// "Book clean.xlsx"; if that exists, it tries "Book clean 1.xlsx", "Book clean 2.xlsx" and
        /// so on until a name is free.
        /// </summary>
        private static string getFreeCleanName(Workbook pBook)
        {
            int counter = 0;
            string synchPath = ExcelManager.ExcelFormatter.GetFileLocalPath(pBook.FullName);

            string path = Path.GetDirectoryName(synchPath);
            string filenameNOEXT = Path.GetFileNameWithoutExtension(synchPath);

            string extension = Path.GetExtension(synchPath);
            string saveName = Path.Combine(path, filenameNOEXT + " clean" + extension);
            if (File.Exists(saveName))
            {
                do
                {
                    counter++;
                    saveName = Path.Combine(path, filenameNOEXT + " clean " + counter.ToString() + extension);
                } while (File.Exists(saveName));
            }
            return saveName;
        }
        private static bool saveAsClean(Workbook originalBook)
        {
            string saveName = Scrubber.getFreeCleanName(originalBook);
            try
            {
                originalBook.SaveAs(saveName);
            }
            catch (COMException)
            {
                // A workbook already in xlExcel12 or macro-enabled format gives up after a COM
                // failure; any other format is retried as a macro-enabled .xlsm.
                XlFileFormat initialFormat = originalBook.FileFormat;
                if (initialFormat == XlFileFormat.xlExcel12 || initialFormat == XlFileFormat.xlOpenXMLWorkbookMacroEnabled)
                    return false;
                return Scrubber.trySaveAsMacroEnabled(originalBook, saveName);
            }
            return true;
        }
        private static bool trySaveAsMacroEnabled(Workbook originalBook, string saveName)
        {
            try
            {
                // The extension is switched to .xlsm to match the macro-enabled format; any
                // exception makes this return false.
                originalBook.SaveAs(Path.ChangeExtension(saveName, ".xlsm"), XlFileFormat.xlOpenXMLWorkbookMacroEnabled);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Returns the first custom XML part whose root element is named ModelMaker with no
        /// namespace, or null. Every part is parsed in turn, so a part with invalid XML makes
        /// XDocument.Parse throw XmlException.
        /// </summary>
        public static CustomXMLPart CalmeToXMLPart(Workbook pFile)
        {
            if (pFile == null)
            {
                throw new ArgumentNullException("pFile");
            }
            foreach (CustomXMLPart thisPart in pFile.CustomXMLParts)
            {
                if (System.Xml.Linq.XDocument.Parse(thisPart.XML).Root.Name == "ModelMaker")
                {
                    return thisPart;
                }
            }
            return null;
        }

        /// <summary>
        /// Deletes only the first matching part; any other parts are left in place.
        /// </summary>
        private static void removeXML(Workbook pFile)
        {
            CustomXMLPart OBXML = CalmeToXMLPart(pFile);
            if (OBXML != null)
                OBXML.Delete();
        }

    }
}
