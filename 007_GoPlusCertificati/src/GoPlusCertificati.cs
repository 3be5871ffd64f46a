/*
 * Builds certificate PDFs for one document. Main reads a database name and a document id from the
 * first command-line argument, builds a SQL Server connection string from a registry value, and
 * streams the rows of sp_Certificati_Query. Rows with TpCertificato "01" go to CodiciSeriali.
 * Other rows go to CertificatoStandard, which fills and flattens a PDF form from the row, appends
 * the listed attachment PDFs and records the merged file through InserimentoAllegato. GetLotto
 * supplies lot text and GoDataToText formats integer dates. Every helper reads the static
 * connection string, timeout and separator, so Main must set them before any helper runs.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.IO;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;

namespace GoPlusCertificati
{
    internal static partial class GoPlusCertificati
    {
        /// <summary>
        /// Database name, taken from the part of the first argument before the comma.
        /// </summary>
        private static string m_NomeDb;
        /// <summary>
        /// Registry connection string with blank and provider segments removed; it names no
        /// database.
        /// </summary>
        private static string m_ConnectionString;
        /// <summary>
        /// m_ConnectionString plus the Database keyword; each helper opens its own connection with
        /// it.
        /// </summary>
        private static string m_ConnectionStringDb;
        /// <summary>
        /// Timeout in seconds for every command; 900 is fifteen minutes.
        /// </summary>
        private static short m_CommandTimeout;
        /// <summary>
        /// Character GoDataToText puts between day, month and year.
        /// </summary>
        private static char m_DateSeparator;

        [STAThread]
        public static void Main()
        {
            try
            {
                m_NomeDb = "";
                m_ConnectionString = "";
                m_ConnectionStringDb = "";
                m_CommandTimeout = 900;
                m_DateSeparator = '/';
                string[] cmdArgs = Environment.GetCommandLineArgs();
                // cmdArgs[0] is the program path, so the expected "name,id" argument is at index
                // 1. For example, "Sales,42" gives m_NomeDb "Sales" and DocId 42. A missing
                // argument or comma throws, and the catch below shows the error in a message box.
                m_NomeDb = cmdArgs[1].Split(',')[0].Trim();
                int DocId = Convert.ToInt32(cmdArgs[1].Split(',')[1]);
                // The default passed to GetValue is null, so a missing registry value makes
                // ToString throw, which also ends in the message box.
                string[] ConnParam = My.MyProject.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\\Software\\TelmeRix\\Plus\\Parametri", "Connessione", null).ToString()
                    .Split(';');
                // UBound on dimension 1 returns the last index, so the loop visits every segment.
                for (int ConnValue = 0; ConnValue <= Information.UBound(ConnParam, 1); ConnValue++)
                {
                    // Keeps each non-blank segment that does not contain "PROVIDER" in any letter
                    // case, because SqlConnection rejects a Provider keyword. For example,
                    // "Provider=P;Server=S; ;Uid=U" becomes "Server=S;Uid=U;".
                    if (Operators.CompareString(ConnParam[ConnValue].Trim(), "", false) != 0 &
                        !ConnParam[ConnValue].ToUpper().Contains("PROVIDER"))
                    {
                        m_ConnectionString = m_ConnectionString + ConnParam[ConnValue].Trim() + ";";
                    }
                }

                // The trailing ';' left by the loop lets the Database keyword be appended
                // directly.
                m_ConnectionStringDb = m_ConnectionString + "Database=" + m_NomeDb + ";";
                using (var ConnDb = new SqlConnection(m_ConnectionStringDb))
                {
                    ConnDb.Open();
                    using (var Cmd = new SqlCommand("sp_Certificati_Query", ConnDb))
                    {
                        Cmd.CommandType = CommandType.StoredProcedure;
                        Cmd.CommandTimeout = m_CommandTimeout;
                        var argparameters = Cmd.Parameters;
                        argparameters.Add("DocId", SqlDbType.Int);
                        argparameters["DocId"].Direction = ParameterDirection.Input;
                        argparameters["DocId"].Value = DocId;
                        // The reader keeps ConnDb busy while each row is handled, which is why the
                        // helpers open separate connections on m_ConnectionStringDb.
                        var ReaderCer = Cmd.ExecuteReader();
                        while (ReaderCer.Read())
                        {
                            if (Operators.ConditionalCompareObjectEqual(ReaderCer["TpCertificato"], "01", false))
                            {
                                CodiciSeriali(ref ReaderCer);
                            }
                            else
                            {
                                CertificatoStandard(ref ReaderCer);
                            }
                        }

                        ReaderCer.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from Main or a helper ends up here. It is shown once in a message
                // box, the remaining rows are not processed, and Main returns normally.
                ProjectData.SetProjectError(ex);
                Exception err = ex;
                Interaction.MsgBox(err.Message);
                ProjectData.ClearProjectError();
            }
        }


        /// <summary>
        /// Produces one merged PDF for the current reader row. It fills the template at FileOrigine
        /// into a temp copy, appends the attachments from PathAllegati, writes the result under
        /// PathCertificato, and then records it as a document attachment. If the template path is
        /// empty or the file is missing, the row produces nothing.
        /// </summary>
        private static void CertificatoStandard(ref SqlDataReader ReaderCer)
        {
            int DocId = Convert.ToInt32(ReaderCer["DocId"]);
            string AFileOrigine = Convert.ToString(ReaderCer["FileOrigine"]);
            string TempFileName = "";
            // TpFile "01" names the file by order reference and item; otherwise it uses document
            // id and row. For example, FileCertificato "CERT", DocId 42 and Riga 3 give
            // "CERT_42_3.pdf".
            if (Operators.ConditionalCompareObjectEqual(ReaderCer["TpFile"], "01", false))
            {
                TempFileName =
                    ReaderCer["FileCertificato"] + "_" + ReaderCer["RifOrd"] + "_" + ReaderCer["NumItemPA"] + ".pdf";
            }
            else
            {
                TempFileName =
                    ReaderCer["FileCertificato"] + "_" + DocId + "_" + ReaderCer["Riga"] + ".pdf";
            }

            // The final file and the temp working copy share the same name, one under
            // PathCertificato and one under the system temp folder.
            string AFile = Path.Combine(Convert.ToString(ReaderCer["PathCertificato"]), TempFileName);
            string TempFileName2 = Path.GetTempPath() + TempFileName;
            if (!string.IsNullOrEmpty(AFileOrigine) && File.Exists(AFileOrigine))
            {
                // The list order is the page order of the output: the filled form first, then the
                // attachments in the order Allegati lists them.
                var Strings = new List<string>();
                Strings.Add(TempFileName2);
                // Allegati is '/'-separated base names. For example, "A/ /B" adds
                // PathAllegati\A.pdf and PathAllegati\B.pdf, and the blank entry is skipped.
                string[] ANomeFile = ReaderCer["Allegati"].ToString()
                    .Split('/');
                for (short i = 0, loopTo = checked((short)(ANomeFile.Length - 1)); i <= loopTo; i = checked((short)(i + 1)))
                {
                    if (!string.IsNullOrEmpty(ANomeFile[i]
                        .Trim()))
                    {
                        Strings.Add(Path.Combine(
                            Convert.ToString(ReaderCer["PathAllegati"]), ANomeFile[i].Trim() + ".pdf"));
                    }
                }

                // Removing an earlier output lets a rerun replace it instead of failing on the
                // existing name.
                if (File.Exists(AFile))
                {
                    File.Delete(AFile);
                }

                if (File.Exists(TempFileName2))
                {
                    File.Delete(TempFileName2);
                }

                // The nested usings close the stamper before the stream, so the temp file is
                // complete before the merge below reads it.
                using (var fileStream = new FileStream(TempFileName2, FileMode.Create))
                {
                    // Attach a PdfReader to a file on the disk.
                    using (var APdfFile = new PdfReader(AFileOrigine))
                    {
                        using (var stamper = new PdfStamper(APdfFile, fileStream))
                        {
                            // Flattening turns the fields into fixed page content, so the output
                            // cannot be edited. GenerateAppearances makes the filled values
                            // visible.
                            stamper.FormFlattening = true;
                            var form = stamper.AcroFields;
                            form.GenerateAppearances = true;
                            // Form fields carry the suffixes 1, 2 and 3, and each pass writes the
                            // same row values to one suffix set. SetField returns false for a
                            // field name the template lacks, and that result is ignored.
                            for (short i = 1; i <= 3; i = checked((short)(i + 1)))
                            {
                                string fieldValue = i.ToString();
                                string ca = ReaderCer["Ca"].ToString();
                                string caExt = ReaderCer["CaExt"].ToString();
                                // The English description is preferred. DesArt is used when
                                // DesArtEN is empty, which includes a database null, since its
                                // ToString is "".
                                string desRiga = Convert.ToString(Interaction.IIf(
                                    string.IsNullOrEmpty(ReaderCer["DesArtEN"].ToString()),
                                    RuntimeHelpers.GetObjectValue(ReaderCer["DesArt"]),
                                    RuntimeHelpers.GetObjectValue(ReaderCer["DesArtEN"])));
                                string desRigaExt =
                                    Convert.ToString(Interaction.IIf(
                                        string.IsNullOrEmpty(ReaderCer["DesArtEN"].ToString()),
                                        RuntimeHelpers.GetObjectValue(ReaderCer["DesArt"]),
                                        RuntimeHelpers.GetObjectValue(ReaderCer["DesArtEN"])));
                                // Detailed lot text goes under the description. Each GetLotto call
                                // opens its own connection, so one pass makes three calls.
                                string txtLottoEstesa = GetLotto(Convert.ToInt32(ReaderCer["RigaId"]), "D");
                                // "Ca" gets the code with the customer code on a second line,
                                // while "CaCli" gets the customer code alone.
                                if (Operators.CompareString(caExt, "", false) != 0)
                                {
                                    ca = ca + "\r\n" + caExt;
                                }

                                if (Operators.CompareString(txtLottoEstesa, "", false) != 0)
                                {
                                    desRigaExt = desRigaExt + "\r\n" + txtLottoEstesa;
                                }

                                form.SetField("RagSoc" + fieldValue, Convert.ToString(ReaderCer["RagSoc"]));
                                form.SetField("Indirizzo" + fieldValue,
                                    Convert.ToString(ReaderCer["Indirizzo"]));
                                form.SetField("Citta" + fieldValue,
                                    Convert.ToString(ReaderCer["Cap"] + " " + ReaderCer["Citta"] + " " +
                                                     ReaderCer["Provincia"]));
                                // Shows year/sequence followed by the document date that
                                // GoDataToText formats from its integer form.
                                form.SetField("RifDoc" + fieldValue,
                                    ReaderCer["YDoc"].ToString() + "/" + ReaderCer["JSeqDoc"].ToString() +
                                    " of " + GoDataToText(Convert.ToInt32(ReaderCer["DDoc"])));
                                form.SetField("RifOrd" + fieldValue, Convert.ToString(ReaderCer["RifOrd"]));
                                form.SetField("RifOrdInt" + fieldValue,
                                    Convert.ToString(ReaderCer["YDocOcl"] + " of " +
                                                     GoDataToText(Convert.ToInt32(ReaderCer["DDocOcl"]))));
                                form.SetField("RifOrdExt" + fieldValue,
                                    Convert.ToString(ReaderCer["RifOrd"] + " of " +
                                                     GoDataToText(Convert.ToInt32(ReaderCer["DRifOrd"]))));
                                form.SetField("Line" + fieldValue, Convert.ToString(ReaderCer["NumItemPA"]));
                                form.SetField("Ca" + fieldValue, ca);
                                form.SetField("CaCli" + fieldValue, caExt);
                                form.SetField("DesArt" + fieldValue, desRiga);
                                form.SetField("DesRiga" + fieldValue, desRigaExt);
                                form.SetField("Um" + fieldValue, Convert.ToString(ReaderCer["Um"]));
                                // Formats with two decimals using the current culture, so 12.5
                                // becomes "12.50" or "12,50".
                                form.SetField("Qt" + fieldValue,
                                    Microsoft.VisualBasic.Strings.Format(RuntimeHelpers.GetObjectValue(ReaderCer["Qt"]), "F2"));
                                form.SetField("YLotto" + fieldValue,
                                    GetLotto(Convert.ToInt32(ReaderCer["RigaId"]), "L"));
                                form.SetField("YLottoExt" + fieldValue,
                                    GetLotto(Convert.ToInt32(ReaderCer["RigaId"]), "D"));
                                form.SetField("Nomenclatura" + fieldValue,
                                    Convert.ToString(ReaderCer["Nomenclatura"]));
                                form.SetField("Origine" + fieldValue,
                                    Convert.ToString(ReaderCer["Origine"] + "-" + ReaderCer["DesOrigine"]));
                                form.SetField("Allegati" + fieldValue,
                                    Convert.ToString(ReaderCer["Allegati"]));
                            }
                        }
                    }
                }

                // Merges every PDF in Strings into the final file through PdfCopy.
                using (var fs = new FileStream(AFile, FileMode.Create))
                {
                    using (var document = new Document(PageSize.A4))
                    {
                        using (var copy = new PdfCopy(document, fs))
                        {
                            document.Open();
                            var loopTo2 = Strings.GetEnumerator();
                            while (loopTo2.MoveNext())
                            {
                                string item = (string)loopTo2.Current;
                                // A listed attachment that is not on disk is skipped without error
                                // and leaves no page in the output.
                                if (File.Exists(item))
                                {
                                    using (var reader = new PdfReader(item))
                                    {
                                        AddDocument(copy, reader);
                                    }
                                }
                            }

                            // The document is closed before PdfCopy is disposed, which finishes
                            // writing the merged file.
                            document.Close();
                        }
                    }
                }

                // The temp form is only needed for the merge, so it is removed once the merge is
                // done.
                if (File.Exists(TempFileName2))
                {
                    File.Delete(TempFileName2);
                }

                // The attachment row is added only after the merged file has been written; its Url
                // is the full output path.
                InserimentoAllegato(DocId, Convert.ToString(ReaderCer["TpAllCertificato"]),
                    Convert.ToString(ReaderCer["DesCertificato"]), AFile);
            }
        }

        /// <summary>
        /// Joins the lots that sp_Certificati_QueryLot returns for RigaId into one string. "L"
        /// gives a short list and "D" gives a multi-line list. Any other TpLotto, or no rows,
        /// returns "".
        /// </summary>
        private static string GetLotto(int RigaId, string TpLotto)
        {
            string result;
            string LottoText = "";
            using (var ConnDb = new SqlConnection(m_ConnectionStringDb))
            {
                ConnDb.Open();
                using (var CmdLotto = new SqlCommand("sp_Certificati_QueryLot", ConnDb))
                {
                    CmdLotto.CommandType = CommandType.StoredProcedure;
                    CmdLotto.CommandTimeout = m_CommandTimeout;
                    var argparameters1 = CmdLotto.Parameters;
                    argparameters1.Add("RigaId", SqlDbType.Int);
                    argparameters1["RigaId"].Direction = ParameterDirection.Input;
                    argparameters1["RigaId"].Value = RigaId;
                    CmdLotto.ExecuteNonQuery();
                    var ReaderLotto = CmdLotto.ExecuteReader();
                    while (ReaderLotto.Read())
                    {
                        string argvalue = TpLotto;
                        switch (argvalue)
                        {
                            case "L":
                                {
                                    // Separators go only between lots, so lots X1 and X2 give "X1
                                    // - X2".
                                    LottoText = Convert.ToString(LottoText +
                                                                 Interaction.IIf(string.IsNullOrEmpty(LottoText), "",
                                                                     " - "))
                                                + ReaderLotto["YLotto"];
                                    break;
                                }

                            case "D":
                                {
                                    // Append a new line
                                    if (Operators.ConditionalCompareObjectEqual(ReaderLotto["TpLotto"], "T", false))
                                    {
                                        // Each lot starts a new line except the first. Lots of
                                        // type "T" show only "Lot: X1". Other lots add a second
                                        // line with "Expir. date: " and DScadenza1 as the reader
                                        // converts it.
                                        LottoText =
                                            Convert.ToString(LottoText + Convert.ToString(
                                                Interaction.IIf(string.IsNullOrEmpty(LottoText), "", "\r\n") +
                                                "Lot: ") +
                                            ReaderLotto["YLotto"]);
                                    }
                                    else
                                    {
                                        LottoText =
                                            Convert.ToString(LottoText + Convert.ToString(
                                                Interaction.IIf(string.IsNullOrEmpty(LottoText), "",
                                                    "\r\n") + "Lot: ") +
                                            ReaderLotto["YLotto"] + "\r\n" +
                                            "Expir. date: " + ReaderLotto["DScadenza1"]);
                                    }

                                    break;
                                }
                        }
                    }

                    ReaderLotto.Close();
                }
            }

            result = LottoText;
            return result;
        }

        /// <summary>
        /// Records Url as an attachment of document DocId through sp_DocAll_Ins, with TpAll as the
        /// attachment type and Note as its description.
        /// </summary>
        private static void InserimentoAllegato(int DocId, string TpAll, string Note, string Url)
        {
            using (var ConnDocAll = new SqlConnection(m_ConnectionStringDb))
            {
                ConnDocAll.Open();
                using (var CmdDocAllIns = new SqlCommand("sp_DocAll_Ins", ConnDocAll))
                {
                    CmdDocAllIns.CommandType = CommandType.StoredProcedure;
                    CmdDocAllIns.CommandTimeout = m_CommandTimeout;
                    var argparameters = CmdDocAllIns.Parameters;
                    // The document type is always "DOC" for certificates written here.
                    argparameters.Add("DocTp", SqlDbType.VarChar, 3);
                    argparameters["DocTp"].Direction = ParameterDirection.Input;
                    argparameters["DocTp"].Value = "DOC";
                    var argparameters1 = CmdDocAllIns.Parameters;
                    argparameters1.Add("DocId", SqlDbType.Int);
                    argparameters1["DocId"].Direction = ParameterDirection.Input;
                    argparameters1["DocId"].Value = DocId;
                    var argparameters2 = CmdDocAllIns.Parameters;
                    argparameters2.Add("TpAll", SqlDbType.VarChar, 6);
                    argparameters2["TpAll"].Direction = ParameterDirection.Input;
                    argparameters2["TpAll"].Value = TpAll;
                    var argparameters3 = CmdDocAllIns.Parameters;
                    argparameters3.Add("Note", SqlDbType.VarChar, 100);
                    argparameters3["Note"].Direction = ParameterDirection.Input;
                    argparameters3["Note"].Value = Note;
                    var argparameters4 = CmdDocAllIns.Parameters;
                    argparameters4.Add("Url", SqlDbType.VarChar, 300);
                    argparameters4["Url"].Direction = ParameterDirection.Input;
                    argparameters4["Url"].Value = Url;
                    CmdDocAllIns.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Reads Value as yyyymmdd and returns dd, month and yyyy joined by m_DateSeparator.
        /// Left-padding to eight characters with zeros keeps short values aligned: 1020304 becomes
        /// "01020304" and then "04/03/0102", while 0 gives "00/00/0000".
        /// </summary>
        public static string GoDataToText(int Value)
        {
            string GoData = Value.ToString()
                .PadLeft(8)
                .Replace(" ", "0");
            string ret = GoData.Substring(6, 2) + m_DateSeparator + GoData.Substring(4, 2) + m_DateSeparator +
                         GoData.Substring(0, 4);
            return ret;
        }
    }
}
