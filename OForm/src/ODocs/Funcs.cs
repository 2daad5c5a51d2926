/*
 * Validates taxpayer and state registration numbers by recomputing their check digits, loads
 * digital certificates from the current user's store or from a database column, and resizes
 * images. IsIE strips separators and accepts the exempt marker, then passes the bare string to one
 * private routine per two-letter state code. Most of those routines parse characters with
 * int.Parse and slice with Substring without guarding, so they rely on IsIE's catch to turn any
 * exception into false. The two database certificate methods run the same PVenda query through
 * Global.SQLConnect, keyed by a control's text with its dots removed. The class keeps no state
 * between calls.
 */
using ETL;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Linq;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;

namespace ODocs
{
    public class Funcs
    {

        //valida CPF verifica digito verificador
        public static bool IsCpf(String cpf)
        {
            // Weights for the first check digit over digits one to nine. The second list puts 11
            // in front because the second pass also covers the first check digit just computed.
            int[] pesoCPF1 = new int[] { 10, 9, 8, 7, 6, 5, 4, 3, 2 };
            int[] pesoCPF2 = new int[] { 11, 10, 9, 8, 7, 6, 5, 4, 3, 2 };
            String tempCpf;
            String digito;
            int soma;
            int resto;
            // Dots and hyphens are stripped, so both masked and bare input are accepted. Any other
            // separator, such as a space inside the number, leaves the length wrong or is
            // rejected as a non-digit.
            cpf = cpf.Trim();
            cpf = cpf.Replace(".", "").Replace("-","");
            // The length is checked here, and any non-digit character gives false.
            if (cpf.Length != 11 || cpf.Any(c => c < '0' || c > '9'))
                return false;
            // Only the nine base digits enter the first sum; both check digits are recomputed and
            // compared at the end.
            tempCpf = cpf.Substring(0, 9);
            soma = 0;

            for (int i = 0; i < 9; i++)
                soma += int.Parse(tempCpf[i].ToString()) * pesoCPF1[i];

            // Remainders 0 and 1 give check digit 0, and any other remainder r gives 11 - r, so
            // the digit is 0 to 9. Example 111.444.777-35: the first sum is
            // 10+9+8+28+24+20+28+21+14 = 162, 162 % 11 = 8, and the digit is 11 - 8 = 3.
            resto = soma % 11;
            if (resto < 2)
                resto = 0;
            else
                resto = 11 - resto;

            digito = resto.ToString();
            // The second sum runs over the nine base digits plus the computed first digit, not the
            // input's tenth character. In the example, 1,1,1,4,4,4,7,7,7,3 weighted 11 down to 2
            // sum to 204, 204 % 11 = 6, and the digit is 5.
            tempCpf = tempCpf + digito;
            soma = 0;
            for (int i = 0; i < 10; i++)
                soma += int.Parse(tempCpf[i].ToString()) * pesoCPF2[i];

            resto = soma % 11;
            if (resto < 2)
                resto = 0;
            else
                resto = 11 - resto;

            digito = digito + resto;

            // After the length check cpf has exactly eleven characters, so EndsWith compares the
            // two computed digits (here "35") with the last two input characters. A null argument
            // throws at Trim before any check.
            return cpf.EndsWith(digito);
        }

        //valida CNPJ verifica digito verificador
        public static bool IsCnpj(string cnpj)
        {
            // The weights run 5 down to 2 and then 9 down to 2. The second list is the first with
            // 6 prepended, so that it also covers the first check digit.
            int[] weight1 = new int[] { 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2 };
            int[] weight2 = new int[] { 6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2 };

            cnpj = cnpj.Trim();
            // Slashes are stripped as well as dots and hyphens, so the masked form
            // 11.222.333/0001-81 reduces to fourteen digits.
            cnpj = cnpj.Replace(".", "").Replace("-", "").Replace("/", "");
            if (cnpj.Length != 14 || cnpj.Any(c => c < '0' || c > '9'))
                return false;

            int sum;
            int rest;
            string digit;
            // Example 11222333000181: the twelve base digits weighted 5,4,3,2,9,8,7,6,5,4,3,2 sum
            // to 102, 102 % 11 = 3, and the first digit is 11 - 3 = 8.
            string tempCnpj = cnpj.Substring(0, 12);
            sum = 0;
            for (int i = 0; i < 12; i++)
                sum += int.Parse(tempCnpj[i].ToString()) * weight1[i];

            rest = sum % 11;
            if (rest < 2)
                rest = 0;
            else
                rest = 11 - rest;

            digit = rest.ToString();
            // Appending the computed first digit gives thirteen digits for the second sum. In the
            // example they sum to 120, 120 % 11 = 10, and the second digit is 11 - 10 = 1, giving
            // "81".
            tempCnpj = tempCnpj + digit;
            sum = 0;
            for (int i = 0; i < 13; i++)
                sum += int.Parse(tempCnpj[i].ToString()) * weight2[i];

            rest = sum % 11;
            if (rest < 2)
                rest = 0;
            else
                rest = 11 - rest;

            digit = digit + rest;

            // As in IsCpf, the last two characters must equal the two computed digits; remainders
            // 0 and 1 map to 0 in both passes.
            return cnpj.EndsWith(digit);
        }

        /// <summary>
        /// Searches the current user's personal certificate store for the first certificate whose
        /// Subject string equals sCert exactly, including case and the order and spacing of its
        /// distinguished-name parts. The result is typed as object, so the caller casts it to
        /// X509Certificate2. The result is null when nothing matches.
        /// </summary>
        public static object GetCertificado(string sCert)
        {
            X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            // ReadOnly is enough because the store is only enumerated; an exception from Open
            // propagates to the caller.
            store.Open(OpenFlags.ReadOnly);

            X509Certificate2Collection collection = store.Certificates; // the list of certificates
            foreach (X509Certificate2 cert in collection)
            {

                if (sCert == cert.Subject.ToString())
                {
                    // The store is closed on both the match path and the no-match path before
                    // returning.
                    store.Close();
                    return cert;
                }
            }

            store.Close();
            return null;
        }

        //Salva Certificado digital byte[] pfx
        public static void SaveCertDigital(Control empresanr)
        {
            // Both database methods read the binary column CERTDigital of PVenda for one PVendaNr,
            // and only the first column of the first returned row is used.
            string query = "SELECT CERTDigital From PVenda Where PVendaNr=@PVendaNr";
            DataTable tabela = new DataTable();
            using (SqlDataAdapter sql = new SqlDataAdapter(query, Global.SQLConnect))
            {
                // The parameter value is the control's text with dots removed, so a masked number
                // such as 1.234 is looked up as 1234. AddWithValue sends it as a string parameter.
                sql.SelectCommand.Parameters.AddWithValue("@PVendaNr", empresanr.Text.Replace(".", ""));
                // Fill opens and closes the connection itself. When no row matches, tabela stays
                // empty and the Rows[0] read below throws IndexOutOfRangeException; a NULL
                // CERTDigital makes the byte[] cast throw InvalidCastException.
                sql.Fill(tabela);
            }

            //Pega o certificado do resultado da pesquisa (lê o campo CERTDigital que é do tipo binary)
            byte[] cert = (byte[])tabela.Rows[0][0];

            // Writes the raw bytes to Temp\Cert<number>.pfx under the application's startup folder
            // and replaces any file of that name. The Temp folder must already exist, or
            // WriteAllBytes throws DirectoryNotFoundException.
            File.WriteAllBytes(Application.StartupPath.ToString() + @"\Temp\Cert" + empresanr.Text.Replace(".", "") + ".pfx", cert);
        }

        
        //Get Certificado digital byte[] pfx
        public static X509Certificate2 GetCertDigital(Control empresanr)
        {
            // Runs the same lookup as SaveCertDigital but builds the certificate in memory instead
            // of writing a file. The same empty-result and NULL-column exceptions apply.
            string query = "SELECT CERTDigital From PVenda Where PVendaNr=@PVendaNr";
            DataTable tabela = new DataTable();
            using (SqlDataAdapter sql = new SqlDataAdapter(query, Global.SQLConnect))
            {
                sql.SelectCommand.Parameters.AddWithValue("@PVendaNr", empresanr.Text.Replace(".", ""));
                sql.Fill(tabela);
            }

            byte[] Cert = (byte[])tabela.Rows[0][0];

            // The bytes are opened as PKCS#12 with a fixed password; a wrong password or damaged
            // data throws CryptographicException.
            X509Certificate2 cert = new X509Certificate2(Cert, "----");

            return cert;
        }

        /// <summary>
        /// Returns a new bitmap that the caller owns and must dispose; the source image is only
        /// read.
        /// </summary>
        public static Image ResizeImage(Image image, Size size, bool preserveAspectRatio = true)
        {
            int newWidth;
            int newHeight;
            // With preserveAspectRatio the image is scaled by the smaller of the two ratios, so it
            // fits inside size without distortion and one side can end up shorter than requested.
            // Example: 800x600 into 200x200 gives ratios 0.25 and 0.333, the smaller 0.25 is used,
            // and the result is 200x150.
            if (preserveAspectRatio)
            {
                int originalWidth = image.Width;
                int originalHeight = image.Height;
                float percentWidth = (float)size.Width / (float)originalWidth;
                float percentHeight = (float)size.Height / (float)originalHeight;
                float percent = percentHeight < percentWidth ? percentHeight : percentWidth;
                newWidth = (int)Math.Round(originalWidth * percent);
                newHeight = (int)Math.Round(originalHeight * percent);
            }
            else
            {
                newWidth = size.Width;
                newHeight = size.Height;
            }
            // If rounding yields 0 for a side, or the requested size is zero, the Bitmap
            // constructor throws ArgumentException.
            Image newImage = new Bitmap(newWidth, newHeight);
            using (Graphics graphicsHandle = Graphics.FromImage(newImage))
            {
                // High-quality bicubic interpolation gives the smoothest result when shrinking, at
                // some cost in speed.
                graphicsHandle.InterpolationMode = InterpolationMode.HighQualityBicubic;
                graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight);
            }
            return newImage;
        }


        /// <summary>
        /// Ds_UF is a two-letter state code matched case-insensitively, and Ds_Inscricao_Estadual
        /// may contain dots, hyphens and slashes. The method returns false for unknown codes and
        /// for any exception inside a state routine, so callers get no reason for a rejection.
        /// </summary>
        public static bool IsIE(string Ds_UF, string Ds_Inscricao_Estadual)
        {
            // These checks sit outside the try block. A null argument is not equal to "" and then
            // throws NullReferenceException at Length instead of returning false.
            if (Ds_UF == "" || Ds_Inscricao_Estadual == "")
            { return false; }

            if (Ds_UF.Length != 2)
            { return false; }

            if (Ds_Inscricao_Estadual.Length == 0)
            { return false; }

            string uf = Ds_UF; string ie = Ds_Inscricao_Estadual;

            // Trim runs before the separators are removed, so inner spaces remain and usually make
            // a state routine fail at int.Parse. Letters are not removed either, so the state
            // routines still see non-digit characters.
            ie = ie.Trim().Replace(".", "").Replace("-", "").Replace("/", "");

            // The exempt marker is accepted in any letter case for every two-letter code, even a
            // code that matches no case below, because this test comes before the switch.
            if (ie.Trim().ToUpper() == "ISENTO") return true;

            // Short strings or non-digits make the state routines throw
            // ArgumentOutOfRangeException or FormatException, and the catch below converts every
            // such exception into false.
            try
            {
                // Each case returns the result of one state routine, and the routines receive only
                // the cleaned number, never the state code.
                switch (uf.ToUpper())
                {
                    case "AC":
                        {
                            return IsIE_AC(ie);
                        }
                    case "AL":
                        {
                            return IsIE_AL(ie);
                        }
                    case "AM":
                        {
                            return IsIE_AM(ie);
                        }
                    case "AP":
                        {
                            return IsIE_AP(ie);
                        }
                    case "BA":
                        {
                            return IsIE_BA(ie);
                        }
                    case "CE":
                        {
                            return IsIE_CE(ie);
                        }
                    case "DF":
                        {
                            return IsIE_DF(ie);
                        }
                    case "ES":
                        {
                            return IsIE_ES(ie);
                        }
                    case "GO":
                        {
                            return IsIE_GO(ie);
                        }
                    case "MA":
                        {
                            return IsIE_MA(ie);
                        }
                    case "MT":
                        {
                            return IsIE_MT(ie);
                        }
                    case "MS":
                        {
                            return IsIE_MS(ie);
                        }
                    case "MG":
                        {
                            return IsIE_MG(ie);
                        }
                    case "PA":
                        {
                            return IsIE_PA(ie);
                        }
                    case "PB":
                        {
                            return IsIE_PB(ie);
                        }
                    case "PE":
                        {
                            return IsIE_PE(ie);
                        }
                    case "PI":
                        {
                            return IsIE_PI(ie);
                        }
                    case "PR":
                        {
                            return IsIE_PR(ie);
                        }
                    case "RJ":
                        {
                            return IsIE_RJ(ie);
                        }
                    case "RN":
                        {
                            return IsIE_RN(ie);
                        }
                    case "RO":
                        {
                            return IsIE_RO(ie);
                        }
                    case "RR":
                        {
                            return IsIE_RR(ie);
                        }
                    case "RS":
                        {
                            return IsIE_RS(ie);
                        }
                    case "SC":
                        {
                            return IsIE_SC(ie);
                        }
                    case "SE":
                        {
                            return IsIE_SE(ie);
                        }
                    case "SP":
                        {
                            return IsIE_SP(ie);
                        }
                    case "TO":
                        {
                            return IsIE_TO(ie);
                        }
                    default:
                        { return false; }
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Accepts only thirteen characters starting with 01. The result compares the input with
        /// its own first twelve characters followed by the digit computed from them.
        /// </summary>
        private static bool IsIE_AC(string Ds_Inscricao_Estadual)
        {

            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 13 || ie.Substring(0, 2) != "01")

                return false;


            string ieValidacao = ie.Trim();

            if (ieValidacao.Substring(0, 2) != "01") return false;

            int soma = 0;
            int peso = 4;
            int digito = 0;


            for (int i = 1; i <= 11; i++)
            {
                digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                if (peso == 1)
                    peso = 9;
                soma += digito * peso;
                peso--;
            }

            int resto = soma % 11;

            soma = 0;
            ieValidacao = (ie.Trim() + "000000000000").Substring(0, 12);

            // For the twelve-digit pass the weights run 5,4,3,2, and then, after peso reaches 1
            // and is reset, 9 down to 2.
            peso = 5;

            for (int i = 1; i <= 12; i++)
            {
                digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                if (peso == 1)
                    peso = 9;
                soma += digito * peso;
                peso--;
            }

            resto = soma % 11;
            // Remainders 0 and 1 give 0 and any other r gives 11 - r; taking the last character of
            // that string keeps a single digit.
            string d2 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 12) + d2;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Accepts nine characters starting with 24 and recomputes the ninth from the first eight,
        /// weighted 9 down to 2.
        /// </summary>
        private static bool IsIE_AL(string Ds_Inscricao_Estadual)
        {

            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 9 || ie.Substring(0, 2) != "24")
                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            if (ieValidacao.Substring(0, 2) != "24") return false;


            int soma = 0;
            int peso = 9;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                soma += digito * peso;
                peso--;
            }

            // The weighted sum is multiplied by 10 before the remainder is taken, and a remainder
            // of 10 becomes 0. Example 240000048: 2*9 + 4*8 + 4*2 = 58, 580 % 11 = 8, so the last
            // digit must be 8.
            soma *= 10;
            int resto = soma % 11;

            string d2 = (resto == 10 ? "0" : Convert.ToString(resto)).Substring((resto == 10 ? "0" : Convert.ToString(resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d2;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Accepts nine characters with no prefix check and recomputes the ninth from the first
        /// eight, weighted 9 down to 2.
        /// </summary>
        private static bool IsIE_AM(string Ds_Inscricao_Estadual)
        {

            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 9)
                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;
            int peso = 9;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                soma += digito * peso;
                peso--;
            }

            int resto = soma % 11;

            // When the weighted sum itself is below 11, the digit is 11 minus the sum rather than
            // a remainder; for example, a sum of 2 gives 9. Otherwise remainders 0 and 1 give 0
            // and any other r gives 11 - r.
            string modulo = soma < 11 ? (11 - soma).ToString() : (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + modulo;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Accepts nine characters starting with 03. The ninth must be the last character of 11
        /// minus the remainder of the weighted first eight.
        /// </summary>
        private static bool IsIE_AP(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 9)
                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);
            int peso = 9;

            if (ieValidacao.Substring(0, 2) != "03")
                return false;

            ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);
            int soma = 0;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                soma += digito * peso;
                peso--;
            }

            int resto = soma % 11;
            int sub = 11 - resto;
            // Keeping only the last character folds 11 - r into one digit: remainder 0 gives 11
            // and so 1, and remainder 1 gives 10 and so 0. Example 03000000x: only the 3 counts,
            // with weight 8, so the sum is 24, 24 % 11 = 2, and 030000009 passes.
            string d2 = Convert.ToString(sub).Substring(Convert.ToString(sub).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d2;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Handles eight- and nine-digit numbers. In both forms the last digit is computed first.
        /// The second-to-last digit is then computed from the other base digits together with that
        /// last digit. The rebuilt string is the base digits followed by the two computed digits in
        /// position order.
        /// </summary>
        private static bool IsIE_BA(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 9 && ie.Length != 8)
                return false;

            string ieValidacao = "";

            // The length check above leaves only 8 or 9, so ieValidacao is set for both allowed
            // lengths.
            switch (ie.Length)
            {
                case 8:
                    ieValidacao = (ie.Trim() + "00000000").Substring(0, 8);
                    break;
                case 9:
                    ieValidacao = (ie.Trim() + "00000000").Substring(0, 9);
                    break;
            }

            int soma = 0;
            int digito;
            int peso = 0;
            int resto;
            string d1 = "";


            string d2 = "";
            string ieCalculada = "";

            if (ieValidacao.Length == 8)
            {
                //IE antigo sem PEso 9
                if ("0123458".IndexOf(ieValidacao.Substring(0, 1), 0, StringComparison.OrdinalIgnoreCase) + 1 > 0)
                {
                    // Eight-digit form with modulus 10: the first six digits are weighted 7 down
                    // to 2, and peso is set to 7 only when i is 1.
                    for (int i = 1; i <= 6; i++)
                    {
                        digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                        if (i == 1)
                            peso = 7;
                        soma += (digito * peso);
                        peso--;
                    }

                    resto = soma % 10;
                    // Remainder 0 gives 0 and any other r gives 10 - r. Example 1234566x:
                    // 1*7+2*6+3*5+4*4+5*3+6*2 = 77, 77 % 10 = 7, so the last digit is 3.
                    d1 = (resto == 0 ? "0" : Convert.ToString(10 - resto)).Substring((resto == 0 ? "0" : Convert.ToString(10 - resto)).Length - 1);
                    ieCalculada = ieValidacao.Substring(0, 7) + d1;

                    // ieCalculada keeps the input's first seven characters and replaces only the
                    // eighth, so this test checks the last digit alone before the other check
                    // digit is computed.
                    if (ieCalculada == ie)
                    {
                        soma = 0;
                        peso = 0;

                        for (int i = 1; i <= 7; i++)
                        {
                            digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                            // At i = 7 the loop reads the character after position 7, the already
                            // checked last digit. The weights 8 down to 2 therefore cover digits
                            // one to six and then the last digit, skipping the seventh digit that
                            // is being computed.
                            if (i == 7)
                            {
                                digito = int.Parse(ieValidacao.Substring(i, 1));
                            }
                            if (i == 1)
                            {
                                peso = 8;
                            }
                            soma += (digito * peso);
                            peso--;
                        }

                        resto = soma % 10;
                        d2 = (resto == 0 ? "0" : Convert.ToString(10 - resto)).Substring((resto == 0 ? "0" : Convert.ToString(10 - resto)).Length - 1);
                        // Continuing the example with input 12345663: 1*8+2*7+3*6+4*5+5*4+6*3+3*2
                        // = 104, 104 % 10 = 4, and the digit is 6. The rebuilt 123456 + 6 + 3
                        // equals the input.
                        ieCalculada = ieValidacao.Substring(0, 6) + d2 + d1;

                        return ieCalculada == ie;
                    }
                    else
                        return false;
                }
                //IE Novo Comeca com 6 7 9 IE Novo com Validacao Mod 11
                else if ("679".IndexOf(ieValidacao.Substring(0, 1), 0, StringComparison.OrdinalIgnoreCase) + 1 > 0)
                {
                    // Eight-digit form whose first digit is 6, 7 or 9: the same two passes as
                    // above, but with modulus 11.
                    soma = 0;
                    for (int i = 1; i <= 6; i++)
                    {
                        digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                        if (i == 1) { peso = 7; }
                        soma += (digito * peso);
                        peso--;
                    }

                    resto = soma % 11;
                    // Remainder 0 gives 0 and any other r gives 11 - r. Remainder 1 gives "10",
                    // whose last character also makes the digit 0.
                    d1 = (resto == 0 ? "0" : Convert.ToString(11 - resto)).Substring((resto == 0 ? "0" : Convert.ToString(11 - resto)).Length - 1);
                    ieCalculada = ieValidacao.Substring(0, 7) + d1;
                    if (ieCalculada == ie)
                    {
                        soma = 0;
                        peso = 0;
                        for (int i = 1; i <= 7; i++)
                        {
                            digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                            if (i == 7)
                            {
                                digito = int.Parse(ieValidacao.Substring(i, 1));
                            }
                            if (i == 1)
                            {
                                peso = 8;
                            }
                            soma += (digito * peso);
                            peso--;
                        }
                        resto = soma % 11;
                        d2 = (resto == 0 ? "0" : Convert.ToString(11 - resto)).Substring((resto == 0 ? "0" : Convert.ToString(11 - resto)).Length - 1);
                        // As in the modulus-10 branch, the seventh-position digit comes before the
                        // last one, and the whole rebuilt string must equal the input.
                        ieCalculada = ieValidacao.Substring(0, 6) + d2 + d1;
                        return ieCalculada == ie;
                    }
                    else
                    { return false; }

                }

            }
            else if (ieValidacao.Length == 9)
            {
                // For nine digits the modulus depends on the second digit, not the first: 0 to 5
                // or 8 select 10, and 6, 7 or 9 select 11.
                int modulo = "0123458".IndexOf(ieValidacao.Substring(1, 1), 0, StringComparison.OrdinalIgnoreCase) + 1 > 0 ? 10 : 11;
                soma = 0;
                // The first seven digits, weighted 8 down to 2, produce the ninth digit.
                for (int i = 1; i <= 7; i++)
                {
                    digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                    if (i == 1)
                    {
                        peso = 8;
                    }
                    soma += (digito * peso);
                    peso--;
                }
                resto = soma % modulo;
                if (modulo == 11)
                {
                    // With modulus 11, remainders 0 and 1 both give 0. With modulus 10 only
                    // remainder 0 does, and any other r gives modulo - r.
                    d1 = (resto == 0 || resto == 1 ? "0" : Convert.ToString(modulo - resto)).Substring((resto == 0 || resto == 1 ? "0" : Convert.ToString(modulo - resto)).Length - 1);
                }
                else
                {
                    d1 = (resto == 0 ? "0" : Convert.ToString(modulo - resto)).Substring((resto == 0 ? "0" : Convert.ToString(modulo - resto)).Length - 1);
                }

                ieCalculada = ieValidacao.Substring(0, 8) + d1;
                // As in the eight-digit form, only the ninth character is compared at this point.
                if (ieCalculada == ie)
                {
                    soma = 0;
                    peso = 0;
                    for (int i = 1; i <= 8; i++)
                    {
                        digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                        // At i = 8 the loop reads the ninth character instead of the eighth, so
                        // the weights 9 down to 2 cover digits one to seven and then the ninth
                        // digit.
                        if (i == 8)
                        {
                            digito = int.Parse(ieValidacao.Substring(i, 1));
                        }
                        if (i == 1)
                        {
                            peso = 9;
                        }
                        soma += (digito * peso);
                        peso--;
                    }
                    resto = soma % modulo;
                    if (modulo == 11)
                    {
                        d2 = (resto == 0 || resto == 1 ? "0" : Convert.ToString(modulo - resto)).Substring((resto == 0 || resto == 1 ? "0" : Convert.ToString(modulo - resto)).Length - 1);
                    }
                    else
                    {
                        d2 = (resto == 0 ? "0" : Convert.ToString(modulo - resto)).Substring((resto == 0 ? "0" : Convert.ToString(modulo - resto)).Length - 1);
                    }
                    // The rebuilt string is the first seven input digits, then the computed
                    // eighth, then the computed ninth.
                    ieCalculada = ieValidacao.Substring(0, 7) + d2 + d1;
                    return ieCalculada == ie;
                }
                else
                { return false; }
            }

            // Reached when an eight-character input starts with a character outside both digit
            // sets, such as a letter.
            return false;
        }

        /// <summary>
        /// Accepts up to nine characters and left-pads them with zeros to nine, so a shorter input
        /// is validated and compared in its padded form.
        /// </summary>
        private static bool IsIE_CE(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            if (ie.Length > 9)
                return false;

            while (ie.Length < 9)
            {
                ie = "0" + ie;
            }


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;
            int peso = 0;
            for (int i = 1; i <= 8; i++)
            {
                peso = int.Parse(ieValidacao.Substring(i - 1, 1));
                peso = peso * (10 - i);
                soma = soma + peso;
            }
            // The digit is 11 minus the remainder, and any value above 9 becomes 0, which covers
            // remainders 0 and 1. Example: a weighted sum of 100 gives 100 % 11 = 1 and 11 - 1 =
            // 10, so the digit is 0.
            int resto = soma % 11;
            peso = 11 - resto;
            if (peso > 9)
            {
                peso = 0;
            }
            string digito = Convert.ToString(peso).Substring(Convert.ToString(peso).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + digito;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Requires thirteen characters starting with one of the listed three-character prefixes.
        /// </summary>
        private static bool IsIE_DF(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            string[] OrigensValidas = { "073", "074", "076", "078", "079", "080", "082" };

            // The prefix is taken before the length is checked. An input shorter than three
            // characters throws here, and IsIE returns false through its catch.
            string prefixoOrigem = ie.Substring(0, 3);

            bool origemValida = OrigensValidas.Any(p => p == prefixoOrigem);

            if (ie.Length != 13 || !origemValida)
                return false;



            string ieValidacao = (ie.Trim() + "0000000000000").Substring(0, 13);

            int soma = 0;
            int peso = 2;
            int digito = 0;


            //Calcula o primeiro dígito
            for (int i = 11; i >= 1; i += -1)
            {
                digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= peso;

                soma += digito;

                peso++;
                if (peso > 9)
                { peso = 2; }
            }

            int resto = ((soma) % 11);
            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 11) + d1;

            // The second pass reads the first twelve characters from right to left. Its weights
            // run 2 to 9 and wrap back to 2, so positions 12 to 1 get 2,3,4,5,6,7,8,9,2,3,4,5.
            soma = 0;
            peso = 2;

            //Calcula o segundo dígito
            for (int i = 12; i >= 1; i += -1)
            {
                digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= peso;

                soma += digito;

                peso++;
                if (peso > 9)
                { peso = 2; }
            }

            resto = soma % 11;
            string d2 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);
            ieCalculada = ieValidacao.Substring(0, 12) + d2;
            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters with no prefix check. The first eight digits, weighted 9 down to 2, give
        /// the ninth.
        /// </summary>
        private static bool IsIE_ES(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 9)
                return false;


            // ieValidacao is the trimmed input without padding, since the length is already nine.
            string ieValidacao = ie.Trim();

            int soma = 0;

            // Calcula o dígito verificador
            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma += digito;
            }

            int resto = soma % 11;
            // Remainders 0 and 1 give 0 and any other r gives 11 - r. Example 251040852:
            // 18+40+7+0+20+0+24+10 = 119, 119 % 11 = 9, and 11 - 9 = 2 matches the last digit.
            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters whose first two digits appear in the prefix list. A remainder of 1 is
        /// handled by a special rule.
        /// </summary>
        private static bool IsIE_GO(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 9)

                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);


            // The two-character prefix is searched as a substring of the comma-separated list, so
            // each listed pair passes.
            if ("10,11,15,20,29".IndexOf(ieValidacao.Substring(0, 2), 0, StringComparison.OrdinalIgnoreCase) + 1 <= 0)

                return false;

            int soma = 0;
            string d2 = "";

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma = soma + digito;
            }

            int resto = soma % 11;

            // Remainder 0 gives 0. Remainder 1 gives 1 only when the first eight digits, read as a
            // number, fall inside the inclusive range in the code, and gives 0 otherwise. Any
            // other r gives 11 - r.
            switch (resto)
            {
                case 0:
                    d2 = "0";
                    break;
                case 1:
                    // Eight digits parse well within int range, since the largest is 99999999.
                    int inscricao = int.Parse(ieValidacao.Substring(0, 8));
                    d2 = (inscricao >= 10103105 && inscricao <= 10119997 ? "1" : "0").Substring((inscricao >= 10103105 && inscricao <= 10119997 ? "1" : "0").Length - 1);
                    break;
                default:
                    d2 = Convert.ToString(11 - resto).Substring(Convert.ToString(11 - resto).Length - 1);
                    break;
            }

            string ieCalculada = ieValidacao.Substring(0, 8) + d2;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters starting with 12, checked with the same weights and remainder rule as
        /// ES.
        /// </summary>
        private static bool IsIE_MA(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 9 || ie.Substring(0, 2) != "12")

                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma = soma + digito;
            }

            int resto = soma % 11;
            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters starting with 13 or 14, checked with the same weights and remainder rule
        /// as ES.
        /// </summary>
        private static bool IsIE_MT(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            string[] OrigensValidas = { "13", "14" };

            // The prefix is taken before the length check. An input shorter than two characters
            // throws here, and IsIE returns false.
            string prefixoOrigem = ie.Substring(0, 2);

            bool origemValida = OrigensValidas.Any(p => p == prefixoOrigem);

            if (ie.Length != 9 || !origemValida)
                return false;

            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma = soma + digito;
            }

            int resto = soma % 11;

            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            // ie.Length - 1 is 8 here, so the rebuilt string is the first eight characters plus
            // the computed digit.
            ieValidacao = ieValidacao.Substring(0, ie.Length - 1) + d1;

            return ieValidacao == ie;

        }

        /// <summary>
        /// Nine characters starting with 28 or 50, checked with the same weights and remainder rule
        /// as ES.
        /// </summary>
        private static bool IsIE_MS(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            // & binds tighter than ||, so this reads: length not 9, or prefix neither 28 nor 50.
            // The Substring calls run only when the length is 9, because || stops at the first
            // true operand.
            if (ie.Length != 9 || ie.Substring(0, 2) != "28" & ie.Substring(0, 2) != "50")

                return false;

            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma = soma + digito;
            }

            int resto = soma % 11;

            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d1;

            return ieCalculada == ie;

        }

        /// <summary>
        /// Needs at least eleven characters. Inputs of eleven or twelve are left-padded to
        /// thirteen. The twelfth and thirteenth characters are check digits verified by two
        /// different rules.
        /// </summary>
        private static bool IsIE_MG(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length < 11)
                return false;


            // An input starting with PR, in any letter case, is accepted without further checks.
            if (ie.Substring(0, 2).ToUpper() == "PR")
                return true;

            if (ie.Length < 13)
            {
                ie = ("0000000000000").Substring(0, 13 - ie.Length) + ie.Trim();
            }

            string ieValidacao = (ie.Trim() + "0000000000000").Substring(0, 13);

            // The first pass reads the first eleven digits with a zero inserted after the third.
            // Example: 0623079040081 becomes 0620307904008, and the loop reads 062030790400.
            string ieValidacao1 = ieValidacao.Substring(0, 3) + "0" + ieValidacao.Substring(3, 9);

            int multiplicador = 1; int soma = 0;

            for (int i = 0; i < 12; i++)
            {
                // Multipliers alternate 1 and 2. A product of 10 or more has 9 subtracted, which
                // equals the sum of its digits; for example, 9*2 = 18 counts as 9.
                if (int.Parse(ieValidacao1.Substring(i, 1)) * multiplicador >= 10)
                {
                    soma = soma + (int.Parse(ieValidacao1.Substring(i, 1)) * multiplicador) - 9;
                }
                else
                {
                    soma = soma + (int.Parse(ieValidacao1.Substring(i, 1)) * multiplicador);
                }

                multiplicador++;
                if (multiplicador == 3)
                { multiplicador = 1; }
            }

            // The digit is the distance from the sum up to the next multiple of ten. For the
            // example the sum is 32 and the next multiple is 40, so the twelfth character must be
            // 8. A sum of 40 gives 10, which is reset to 0.
            multiplicador = (int)((Math.Floor((Convert.ToDecimal(soma) + 10) / 10) * 10) - soma);

            if (multiplicador % 10 == 0)
            { multiplicador = 0; }

            if (multiplicador != Convert.ToInt32(ie.Substring(11, 1)))
            { return false; }

            // The second pass uses the padded input, including the twelfth digit just checked. Its
            // multipliers are 3 and 2, then 11 down to 2.
            multiplicador = 3;
            soma = 0;

            for (int i = 0; i < 12; i++)
            {
                soma = soma + (int.Parse(ie.Substring(i, 1)) * multiplicador);
                multiplicador--;
                if (multiplicador == 1)
                { multiplicador = 11; }
            }

            // For the example, 0+12+22+30+0+56+63+0+20+0+0+16 = 219, 219 % 11 = 10, and 11 - 10 =
            // 1 is the thirteenth character. Results of 10 or 11 become 0.
            multiplicador = 11 - (soma % 11);

            if (multiplicador >= 10)
            { multiplicador = 0; }

            return multiplicador == Convert.ToInt32(ie.Substring(12, 1));
        }

        /// <summary>
        /// Nine characters starting with 15, checked with the same weights and remainder rule as
        /// ES.
        /// </summary>
        private static bool IsIE_PA(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 9 || ie.Substring(0, 2) != "15")
                return false;

            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma = soma + digito;
            }

            int resto = soma % 11;

            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters with no prefix. Using 11 minus the remainder, with values above 9 turned
        /// into 0, gives the same digits as the ES rule.
        /// </summary>
        private static bool IsIE_PB(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 9)
                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;
            int peso = 0;

            for (int i = 1; i <= 8; i++)
            {
                peso = int.Parse(ieValidacao.Substring(i - 1, 1));
                peso = peso * (10 - i);
                soma = soma + peso;
            }
            int resto = soma % 11;
            peso = 11 - resto;
            if (peso > 9)
            {
                peso = 0;
            }

            string d1 = Convert.ToString(peso).Substring(Convert.ToString(peso).Length - 1);
            string ieCalculada = ieValidacao.Substring(0, 8) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters with two check digits. Both use weights rising from 2 leftward and 11
        /// minus the remainder, with 10 or 11 becoming 0.
        /// </summary>
        private static bool IsIE_PE(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 9)
                return false;


            // Padding to fourteen only appends zeros past the ninth character, and the loops read
            // at most the first eight.
            string ieValidacao = (ie.Trim() + "00000000000000").Substring(0, 14);


            int soma = 0;

            int peso = 2;

            // The first seven digits get weights 8 down to 2 from left to right; seven positions
            // never reach the wrap at 9.
            for (int i = 7; i >= 1; i += -1)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= peso;
                soma += digito;
                peso++;

                if (peso > 9)
                { peso = 2; }
            }

            int resto = soma % 11;

            int modulo = 11 - resto;

            if (modulo >= 10)
            { modulo = 0; }

            // The eighth character is checked here, and a mismatch returns false before the ninth
            // is computed.
            if (modulo != Convert.ToInt32(ie.Substring(7, 1)))
            { return false; }

            string d1 = Convert.ToString(modulo).Substring(Convert.ToString(modulo).Length - 1);


            string ieCalculada = ieValidacao.Substring(0, 7) + d1;


            if (ieCalculada != ie.Substring(0, 8))
            { return false; }

            soma = 0;

            peso = 2;

            // The second pass covers the first eight input characters, including the checked
            // eighth, with weights 9 down to 2.
            for (int i = 8; i >= 1; i += -1)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= peso;
                soma += digito;
                peso++;

                if (peso > 9)
                { peso = 2; }

            }

            resto = soma % 11;

            modulo = 11 - resto;

            if (modulo >= 10)
            { modulo = 0; }

            // modulo is 0 to 9 here, so its string is one digit and is compared directly with the
            // ninth character.
            return modulo.ToString() == ie.Substring(8, 1);
        }

        /// <summary>
        /// Nine characters with no prefix, checked with the same weights and remainder rule as ES.
        /// </summary>
        private static bool IsIE_PI(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 9)
                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);


            int soma = 0;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma = soma + digito;
            }

            int resto = soma % 11;

            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Ten characters with two check digits. Both use modulus 11, and their weights cycle 2 to
        /// 7 from the right.
        /// </summary>
        private static bool IsIE_PR(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 10)
                return false;

            string ieValidacao = (ie.Trim() + "0000000000").Substring(0, 10);

            string d1 = "";
            string d2 = "";
            int soma = 0;

            //Calcula o nono dígito
            int peso = 2;

            // Positions 8 to 1 get weights 2,3,4,5,6,7,2,3.
            for (int i = 8; i >= 1; i += -1)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= peso;
                soma += digito;
                peso++;

                if (peso > 7)
                { peso = 2; }
            }

            int resto = soma % 11;
            d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            // d3 holds the eight base digits plus the computed ninth. The second pass reads d3
            // rather than the input, so the tenth digit depends on the computed ninth.
            string d3 = ieValidacao.Substring(0, 8) + d1;

            //Calcula o décimo dígito
            soma = 0;

            peso = 2;

            // Positions 9 to 1 get weights 2,3,4,5,6,7,2,3,4.
            for (int i = 9; i >= 1; i += -1)
            {
                int digito = int.Parse(d3.Substring(i - 1, 1));
                digito *= peso;
                soma += digito;
                peso++;

                if (peso > 7)
                { peso = 2; }
            }

            resto = soma % 11;

            d2 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            d3 += d2;

            // The whole ten-character rebuild must equal the input.
            return d3 == ie;
        }

        /// <summary>
        /// Eight characters with one check digit. Positions 7 to 1 get weights 2,3,4,5,6,7,2.
        /// Remainders 0 and 1 give 0, and any other r gives 11 - r.
        /// </summary>
        private static bool IsIE_RJ(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 8)

                return false;


            string ieValidacao = (ie.Trim() + "00000000").Substring(0, 8);

            string d1 = "";
            string ieCalculada = "";
            int soma = 0;

            //Calcula o dígito verificador

            int peso = 2;

            for (int i = 7; i >= 1; i += -1)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= peso;
                soma += digito;
                peso++;

                if (peso > 7)
                { peso = 2; }
            }

            int resto = soma % 11;

            d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            ieCalculada = ieValidacao.Substring(0, 7) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Handles two lengths: nine digits starting with 20, or ten digits with no prefix check.
        /// </summary>
        private static bool IsIE_RN(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            string ieValidacao = "";

            // For any other length ieValidacao stays empty. The Substring call below then throws,
            // and IsIE returns false through its catch.
            switch (ie.Length)
            {
                case 9:
                    ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);
                    break;

                case 10:
                    ieValidacao = (ie.Trim() + "000000000").Substring(0, 10);
                    break;
            }

            int soma = 0;

            if (ieValidacao.Substring(0, 2) == "20" && ieValidacao.Length == 9)
            {
                for (int i = 1; i <= 8; i++)
                {
                    int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                    digito *= (10 - i);
                    soma = soma + digito;
                }

                // Both forms multiply the weighted sum by 10 before taking the remainder, so the
                // digit is (10 * sum) % 11, with 10 turned into 0.
                soma *= 10;
                int resto = soma % 11;

                string digitoRN = (resto > 9 ? "0" : Convert.ToString(resto)).Substring((resto > 9 ? "0" : Convert.ToString(resto)).Length - 1);

                string ieCalculada = ieValidacao.Substring(0, 8) + digitoRN;

                return ieCalculada == ie;
            }
            else if (ieValidacao.Length == 10)
            {
                soma = 0;

                // In the ten-digit form, the first nine digits are weighted 10 down to 2.
                for (int i = 1; i <= 9; i++)
                {
                    int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                    digito *= (11 - i);
                    soma = soma + digito;
                }

                soma *= 10;
                int resto = soma % 11;
                // A remainder of 10 gives the string "10", and its last character makes the digit
                // 0.
                string digitoRN = (resto > 10 ? "0" : Convert.ToString(resto)).Substring((resto > 10 ? "0" : Convert.ToString(resto)).Length - 1);

                string ieCalculada = ieValidacao.Substring(0, 9) + digitoRN;

                return ieCalculada == ie;
            }

            // Reached by a nine-digit input that does not start with 20.
            return false;
        }

        /// <summary>
        /// Fourteen characters. The first thirteen, weighted by the digits of pesoString, give the
        /// last one.
        /// </summary>
        private static bool IsIE_RO(string Ds_Inscricao_Estadual)
        {
            //RO - Rondônia - Validação de Inscrição Estadual

            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 14)

                return false;

            // Parsed before the try, so a non-digit last character throws here and is caught in
            // IsIE.
            int d1 = int.Parse(ie.Substring(ie.Length - 1, 1));

            string s1 = ie;
            //obter somatório de validação
            int soma = 0;
            int numero = 0;
            int peso = 0;
            // Each character of this string is one weight, giving 6,5,4,3,2 and then 9 down to 2
            // across the thirteen positions.
            string pesoString = "6543298765432";


            // A non-digit among the first thirteen characters makes int.Parse throw, and this
            // catch returns false.
            try
            {
                for (int i = 1; i <= 13; i++)
                {
                    numero = int.Parse(s1.Substring(i - 1, 1));
                    peso = int.Parse(pesoString.Substring(i - 1, 1));

                    numero = numero * peso;
                    soma = soma + numero;
                }

                int resto = soma % 11;
                int digitoRO = 11 - resto;
                // 11 - r ranges from 1 to 11, and the values 10 and 11 become 0 and 1. Remainder 1
                // therefore gives 0, and remainder 0 gives 1.
                if (digitoRO > 9)
                {
                    digitoRO = digitoRO - 10;
                }

                return digitoRO == d1;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Nine characters starting with 24. The check uses modulus 9 instead of 11.
        /// </summary>
        private static bool IsIE_RR(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 9 || ie.Substring(0, 2) != "24")

                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;

            // Weights rise from 1 to 8 from left to right, and the digit is the plain remainder of
            // the sum divided by 9. Example 24000000x: 2*1 + 4*2 = 10 and 10 % 9 = 1, so 240000001
            // passes.
            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= i;
                soma = soma + digito;
            }

            int resto = soma % 9;

            string d1 = (Convert.ToString(resto)).Substring((Convert.ToString(resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Ten characters. The first nine digits give the tenth.
        /// </summary>
        private static bool IsIE_RS(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 10)
                return false;


            string ieValidacao = (ie.Trim() + "0000000000").Substring(0, 10);

            int soma = 0;

            int peso = 2;
            int digito = 0;

            //Calcula o décimo dígito
            for (int i = 9; i >= 1; i += -1)
            {
                // Positions 9 to 1 get weights 2 to 9, and then 2 again at the first position.
                digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= peso;
                soma += digito;

                peso++;

                if (peso > 9)
                { peso = 2; }
            }

            int resto = soma % 11;

            // Values of 11 - r above 9 become 0, which covers remainders 0 and 1.
            digito = 11 - resto;

            if (digito > 9)
            { digito = 0; }

            string d1 = Convert.ToString(digito).Substring(Convert.ToString(digito).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 9) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters with no prefix, checked with the same weights and remainder rule as ES;
        /// for example, 251040852 passes.
        /// </summary>
        private static bool IsIE_SC(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;


            if (ie.Length != 9)
                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma = soma + digito;
            }

            int resto = soma % 11;

            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + d1;

            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters with no prefix, computed the same way as PB.
        /// </summary>
        private static bool IsIE_SE(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            if (ie.Length != 9)
                return false;


            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;
            int peso = 0;

            for (int i = 1; i <= 8; i++)
            {
                peso = int.Parse(ieValidacao.Substring(i - 1, 1));
                peso = peso * (10 - i);
                soma = soma + peso;
            }

            int resto = soma % 11;
            peso = 11 - resto;

            if (peso > 9)
                peso = 0;

            string digito = Convert.ToString(peso).Substring(Convert.ToString(peso).Length - 1);

            string ieCalculada = ieValidacao.Substring(0, 8) + digito;

            return ieCalculada == ie;
        }

        /// <summary>
        /// The first character selects one of two layouts: a P-prefixed form with one check digit,
        /// or a plain twelve-digit form with two. No length is checked, so an input of the wrong
        /// length fails the final comparison after zero padding or truncation.
        /// </summary>
        private static bool IsIE_SP(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;

            string ieValidacao; string ieCalculada;

            int soma; int peso;

            // Only an uppercase P selects this branch, and IsIE does not change letter case.
            if (ie.Substring(0, 1) == "P")
            {
                ieValidacao = (ie.Trim() + "0000000000000").Substring(0, 13);

                //Calcula o décimo dígito

                soma = 0;

                peso = 1;

                // The loop starts at index 1 to skip the P and reads the next eight digits.
                for (int i = 1; i <= 8; i++)
                {
                    int digito = int.Parse(ieValidacao.Substring(i, 1));
                    digito *= peso;
                    soma += digito;

                    peso++;
                    // peso skips 2 and 9, so the eight weights are 1,3,4,5,6,7,8,10.
                    if (peso == 2)
                    {
                        peso = 3;
                    }
                    if (peso == 9)
                    {
                        peso = 10;
                    }
                }

                int resto = soma % 11;

                // The digit is the last character of the remainder itself, so a remainder of 10
                // gives 0.
                string d1 = Convert.ToString(resto).Substring(Convert.ToString(resto).Length - 1);



                // The computed digit replaces the tenth character, at index 9, and the last three
                // characters are copied from the input.
                ieCalculada = ieValidacao.Substring(0, 9) + d1 + ieValidacao.Substring(10, 3);

            }
            else
            {
                // In the plain form, the check digits sit at the ninth and twelfth positions of
                // twelve digits.
                ieValidacao = (ie.Trim() + "000000000000").Substring(0, 12);

                soma = 0;

                peso = 1;

                //Calcula o nono dígito
                for (int i = 1; i <= 8; i++)
                {
                    int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                    digito *= peso;
                    soma += digito;

                    peso++;
                    if (peso == 2)
                    {
                        peso = 3;
                    }
                    if (peso == 9)
                    {
                        peso = 10;
                    }
                }

                int resto = soma % 11;

                string d1 = Convert.ToString(resto).Substring(Convert.ToString(resto).Length - 1);



                // The computed ninth digit is placed between the first eight digits and the
                // input's tenth and eleventh characters.
                ieCalculada = ieValidacao.Substring(0, 8) + d1 + ieValidacao.Substring(9, 2);

                soma = 0;

                // In the second pass, the first eleven characters of ieValidacao are read right to
                // left. They get weights 2 up to 10, and then 2 and 3 for the two leftmost
                // positions.
                peso = 2;

                //Calcula o décimo segundo dígito
                for (int i = 11; i >= 1; i += -1)
                {
                    int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                    digito *= peso;
                    soma += digito;

                    peso++;

                    if (peso > 10)
                    { peso = 2; }
                }

                resto = soma % 11;

                // As in the first pass, the digit is the last character of the remainder, so 10
                // gives 0.
                string d2 = Convert.ToString(resto).Substring(Convert.ToString(resto).Length - 1);

                ieCalculada += d2;

            }

            // Both layouts end with a whole-string comparison, so the rebuilt string must match
            // the input in length and in every character.
            return ieCalculada == ie;
        }

        /// <summary>
        /// Nine characters starting with 29, checked with the same weights and remainder rule as
        /// ES.
        /// </summary>
        private static bool IsIE_TO(string Ds_Inscricao_Estadual)
        {
            string ie = Ds_Inscricao_Estadual;
            //Verifica o total de caracteres
            if (ie.Length != 9 || ie.Substring(0, 2) != "29")
                return false;

            //Obtém os caracteres da posição 01 a 08 da ie recebida
            string ieValidacao = (ie.Trim() + "000000000").Substring(0, 9);

            int soma = 0;

            for (int i = 1; i <= 8; i++)
            {
                int digito = int.Parse(ieValidacao.Substring(i - 1, 1));
                digito *= (10 - i);
                soma += digito;
            }

            int resto = soma % 11;

            // Remainders 0 and 1 give 0, and any other r gives 11 - r.
            string d1 = (resto < 2 ? "0" : Convert.ToString(11 - resto)).Substring((resto < 2 ? "0" : Convert.ToString(11 - resto)).Length - 1);
            ieValidacao = ieValidacao.Substring(0, 8) + d1;

            return ieValidacao == ie;
        }
    }
}
