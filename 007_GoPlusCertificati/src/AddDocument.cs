using iTextSharp.text.pdf;

namespace GoPlusCertificati
{
    internal static partial class GoPlusCertificati
    {
        private static PdfCopy m_FormCopy;

        /// <summary>
        /// PdfCopy.AddDocument, which iTextSharp.LGPLv2.Core lacks: adds every page of the reader
        /// and copies the first form met into the output, whose catalog names that form.
        /// </summary>
        private static void AddDocument(PdfCopy copy, PdfReader reader)
        {
            for (int page = 1; page <= reader.NumberOfPages; page++)
            {
                copy.AddPage(copy.GetImportedPage(reader, page));
            }

            if (m_FormCopy != copy && reader.Catalog.Get(PdfName.Acroform) != null)
            {
                copy.CopyAcroForm(reader);
                m_FormCopy = copy;
            }
        }
    }
}
