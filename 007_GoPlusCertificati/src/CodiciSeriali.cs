/*
 * Builds one PDF certificate per serial code of a document row and registers each certificate as
 * an attachment of that document. Header values come from the caller's open reader, and the serial
 * codes come from a separate query. One field map is filled once, and only its two lot entries
 * change for each code. Each certificate is stamped into a temporary file, merged with the row's
 * attachment PDFs through AddDocument, and then registered through InserimentoAllegato.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using iTextSharp.text;
using iTextSharp.text.pdf;

namespace GoPlusCertificati
{
    internal static partial class GoPlusCertificati
    {
        /// <summary>
        /// Serial-code certificate (TpCertificato "01"): one certificate per serial code of the row,
        /// the codes being the row's lots from sp_Certificati_QueryLot. Each is the template filled
        /// as the standard certificate (fields suffixed 1 to 3) with its own code in the lot fields,
        /// flattened, merged with the attachment PDFs into PathCertificato as
        /// FileCertificato_code.pdf and registered as a document attachment. Nothing is produced
        /// when the template path is empty or the file is missing.
        /// </summary>
        private static void CodiciSeriali(ref SqlDataReader ReaderCer)
        {
            int DocId = Convert.ToInt32(ReaderCer["DocId"]);
            string AFileOrigine = Convert.ToString(ReaderCer["FileOrigine"]);
            // The template check comes before the lot query, so a missing template skips the
            // database round trip.
            if (string.IsNullOrEmpty(AFileOrigine) || !File.Exists(AFileOrigine))
            {
                return;
            }

            var Seriali = new List<string>();
            // A separate connection is used while ReaderCer stays open and is read again below;
            // all codes are loaded into Seriali and the connection is closed before any PDF work.
            using (var ConnDb = new SqlConnection(m_ConnectionStringDb))
            {
                ConnDb.Open();
                using (var CmdLotto = new SqlCommand("sp_Certificati_QueryLot", ConnDb))
                {
                    CmdLotto.CommandType = CommandType.StoredProcedure;
                    CmdLotto.CommandTimeout = m_CommandTimeout;
                    CmdLotto.Parameters.Add("RigaId", SqlDbType.Int).Value = Convert.ToInt32(ReaderCer["RigaId"]);
                    using (var ReaderLotto = CmdLotto.ExecuteReader())
                    {
                        // No lots leaves Seriali empty, and then the loop below writes no file and
                        // registers nothing.
                        while (ReaderLotto.Read())
                        {
                            Seriali.Add(Convert.ToString(ReaderLotto["YLotto"]));
                        }
                    }
                }
            }

            string ca = ReaderCer["Ca"].ToString();
            string caExt = ReaderCer["CaExt"].ToString();
            // The English description wins; an empty DesArtEN falls back to DesArt.
            string desRiga = string.IsNullOrEmpty(ReaderCer["DesArtEN"].ToString())
                ? ReaderCer["DesArt"].ToString()
                : ReaderCer["DesArtEN"].ToString();
            if (caExt != "")
            {
                // The customer code goes on a second line, e.g. ca "A100" and caExt "X-7" give
                // "A100\r\nX-7"; an empty caExt leaves ca unchanged.
                ca = ca + "\r\n" + caExt;
            }

            var Campi = new Dictionary<string, string>
            {
                { "RagSoc", Convert.ToString(ReaderCer["RagSoc"]) },
                { "Indirizzo", Convert.ToString(ReaderCer["Indirizzo"]) },
                { "Citta", ReaderCer["Cap"] + " " + ReaderCer["Citta"] + " " + ReaderCer["Provincia"] },
                { "RifDoc", ReaderCer["YDoc"] + "/" + ReaderCer["JSeqDoc"] + " of " + GoDataToText(Convert.ToInt32(ReaderCer["DDoc"])) },
                { "RifOrd", Convert.ToString(ReaderCer["RifOrd"]) },
                { "RifOrdInt", ReaderCer["YDocOcl"] + " of " + GoDataToText(Convert.ToInt32(ReaderCer["DDocOcl"])) },
                { "RifOrdExt", ReaderCer["RifOrd"] + " of " + GoDataToText(Convert.ToInt32(ReaderCer["DRifOrd"])) },
                { "Line", Convert.ToString(ReaderCer["NumItemPA"]) },
                { "Ca", ca },
                { "CaCli", caExt },
                { "DesArt", desRiga },
                { "DesRiga", desRiga },
                { "Um", Convert.ToString(ReaderCer["Um"]) },
                { "Qt", Microsoft.VisualBasic.Strings.Format(ReaderCer["Qt"], "F2") },
                { "Nomenclatura", Convert.ToString(ReaderCer["Nomenclatura"]) },
                { "Origine", ReaderCer["Origine"] + "-" + ReaderCer["DesOrigine"] },
                { "Allegati", Convert.ToString(ReaderCer["Allegati"]) }
            };
            var Allegati = new List<string>();
            // Allegati is a slash-separated list of names without extension, e.g. "A/ B//C" yields
            // PathAllegati\A.pdf, B.pdf and C.pdf, with blank entries dropped.
            foreach (string NomeFile in ReaderCer["Allegati"].ToString().Split('/'))
            {
                if (NomeFile.Trim() != "")
                {
                    Allegati.Add(Path.Combine(Convert.ToString(ReaderCer["PathAllegati"]), NomeFile.Trim() + ".pdf"));
                }
            }

            foreach (string Seriale in Seriali)
            {
                string TempFileName = ReaderCer["FileCertificato"] + "_" + Seriale + ".pdf";
                string AFile = Path.Combine(Convert.ToString(ReaderCer["PathCertificato"]), TempFileName);
                string TempFileName2 = Path.GetTempPath() + TempFileName;
                // Only these two entries change per code; every other value in Campi is shared by
                // all iterations.
                Campi["YLotto"] = Seriale;
                Campi["YLottoExt"] = Seriale;
                // The template is reopened for every code, and the using blocks close the stamper,
                // reader and stream before the temporary file is read back for merging.
                using (var fileStream = new FileStream(TempFileName2, FileMode.Create))
                using (var APdfFile = new PdfReader(AFileOrigine))
                using (var stamper = new PdfStamper(APdfFile, fileStream))
                {
                    stamper.FormFlattening = true;
                    stamper.AcroFields.GenerateAppearances = true;
                    // Each entry is set under three names, e.g. Qt1, Qt2 and Qt3; a name the
                    // template lacks is simply not set.
                    for (int i = 1; i <= 3; i++)
                    {
                        foreach (var Campo in Campi)
                        {
                            stamper.AcroFields.SetField(Campo.Key + i, Campo.Value);
                        }
                    }
                }

                // The stamped certificate comes first, followed by the attachments in their listed
                // order.
                var Strings = new List<string> { TempFileName2 };
                Strings.AddRange(Allegati);
                using (var fs = new FileStream(AFile, FileMode.Create))
                using (var document = new Document(PageSize.A4))
                using (var copy = new PdfCopy(document, fs))
                {
                    document.Open();
                    foreach (string item in Strings)
                    {
                        // A missing attachment file is skipped without error, so the output may
                        // hold only the certificate.
                        if (File.Exists(item))
                        {
                            using (var reader = new PdfReader(item))
                            {
                                AddDocument(copy, reader);
                            }
                        }
                    }

                    document.Close();
                }

                // The temporary file is removed only after the merged file is closed;
                // FileMode.Create above overwrites any earlier certificate with the same name.
                File.Delete(TempFileName2);
                // The merged file is registered against DocId with the row's attachment type and
                // description.
                InserimentoAllegato(DocId, Convert.ToString(ReaderCer["TpAllCertificato"]),
                    Convert.ToString(ReaderCer["DesCertificato"]), AFile);
            }
        }
    }
}
