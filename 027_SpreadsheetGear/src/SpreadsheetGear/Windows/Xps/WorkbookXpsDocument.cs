/*
 * Turns a WorkbookPrintDocument into XPS, written to a file, to a caller's stream, to a new memory
 * stream or byte array, or to an in-memory package registered in PackageStore. Every export first
 * resets the print document's page numbering so each output starts counting afresh. The file and
 * memory variants all go through SaveToStream(Stream). CreateXpsDocument instead uses the XPS
 * document writer and leaves the package open for the returned document.
 */
using System;
using System.IO;
using System.IO.Packaging;
using System.Security;
using System.Windows.Xps.Packaging;
using System.Windows.Xps.Serialization;
using SpreadsheetGear.Windows.Printing;

namespace SpreadsheetGear.Windows.Xps
{
    public class WorkbookXpsDocument
    {
        WorkbookPrintDocument _workbookPrintDocument;

        public WorkbookXpsDocument(WorkbookPrintDocument workbookPrintDocument)
        {
            _workbookPrintDocument = workbookPrintDocument;
        }

        public void SaveToFile(string fileName)
        {
            // FileMode.Create overwrites any existing file of that name.
            using (FileStream fileStream = new FileStream(fileName, FileMode.Create))
                SaveToStream(fileStream);
        }
        public Stream SaveToStream()
        {
            return SaveToMemoryStream();
        }
        [SecuritySafeCritical]
        public void SaveToStream(Stream stream)
        {
            _workbookPrintDocument.ResetPageNumber();

            using (Package package = Package.Open(stream, FileMode.Create))
            using (XpsDocument xpsDocument = new XpsDocument(package, CompressionOption.Normal))
            {
                BasePackagingPolicy policy = new XpsPackagingPolicy(xpsDocument);
                // The serializer runs in non-batch mode, and Commit flushes it before the package
                // and document are closed.
                XpsSerializationManager manager = new XpsSerializationManager(policy, false);

                manager.SaveAsXaml(_workbookPrintDocument);
                manager.Commit();
            }
        }
        public byte[] SaveToMemory()
        {
            return SaveToMemoryStream().ToArray();
        }
        [SecuritySafeCritical]
        public XpsDocument CreateXpsDocument(Uri packageUri)
        {
            _workbookPrintDocument.ResetPageNumber();

            // This package is not disposed here because the returned XpsDocument still reads from
            // it; the caller owns its lifetime.
            Package package = Package.Open(new MemoryStream(), FileMode.Create, FileAccess.ReadWrite);
            // Any package already registered under the same URI is removed first so AddPackage can
            // succeed, which lets repeated calls reuse one URI.
            if (PackageStore.GetPackage(packageUri) != null)
                PackageStore.RemovePackage(packageUri);
            PackageStore.AddPackage(packageUri, package);

            XpsDocument xpsDocument = new XpsDocument(package, CompressionOption.Normal, packageUri.ToString());
            XpsDocument.CreateXpsDocumentWriter(xpsDocument).Write(_workbookPrintDocument);
            return xpsDocument;
        }
        MemoryStream SaveToMemoryStream()
        {
            MemoryStream stream = new MemoryStream();
            SaveToStream(stream);
            return stream;
        }
    }
}
