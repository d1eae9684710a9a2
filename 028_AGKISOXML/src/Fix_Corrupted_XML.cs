using System;
using System.IO;
using System.Text;
using System.Xml;
using static System.Net.Mime.MediaTypeNames;

namespace AGK_ISOXML;

/// <summary>
/// The counter and flag are static, so every call shares them, including the retry made from
/// finally.
/// </summary>
internal static class Fix_Corrupted_XML
{
    internal static int errorCounter = 0;
    internal static bool hasError = false;
    

    /// <summary>
    /// Verifica se o arquivo tem erro de posição de caracter (tag) que o faça ser de um arquivo XML inaceitável no programa. Caso tenha algum erro, ele tenta consertar e refazer o arquivo corrigido
    /// </summary>
    /// <param name="file">caminho completo do arquivo XML a verificar erros de caracteres (tags) </param>
    internal static bool IsXmlOk(string file)
    {
        //armazena temporariamente a pasta do arquivo com o erro, para que esta possa ser corrigida.
        string folder = Path.GetDirectoryName(file);
        string inputFile = file;
        // The backup name is fixed, whatever the input file is called.
        string backupFile = Path.Combine(folder,"TASKDATA - Copy.xml");
        // Lines are read up front with the same encoding used to write them back after a patch.
        string[] inputStream = File.ReadAllLines(inputFile, Encoding.Default);
        XmlTextReader reader = null;

        try
        {
            reader = new XmlTextReader(file);
            reader.XmlResolver = null;
            reader.WhitespaceHandling = WhitespaceHandling.None;

            while (reader.Read())
            {
                //verificar dentro do arquivo os caracteres (tags) de erros que identifique-os para então ser corrigido
                if (!reader.CanResolveEntity)
                {
                    return false;
                }
            }
            //o arquivo está OK
            hasError = false;
        }
        catch (XmlException xmlException)
        {
            //o arquivo xml possui caracter (tag) em posição incompatível com o necessário
            hasError = true;  //necessário para o método finally identificar o procedimento.
            errorCounter++;

            // try to fix it...
            int lineNumber = xmlException.LineNumber - 1;
            int linePosition = xmlException.LinePosition - 1;
            string line = inputStream[lineNumber];
            string newLine = "";

            // get line and eliminate invalid character
            if (xmlException.Message.Contains("'@'"))
            {
                newLine = line.Replace("@", "A");
            }
            else
            {
                // One character is dropped: with LinePosition 10, index 9, the tenth character, is
                // removed.
                newLine = line.Substring(0, linePosition) + line.Substring(linePosition + 1);
            }
           
            inputStream[lineNumber] = newLine;

            // Make a copy
            if (!File.Exists(backupFile))
            {
                File.Copy(inputFile, backupFile, true);
            }

            // process the XML file again...
        }
        catch (Exception)
        {
            //Houve um erro desconhecido
            hasError = true;  //necessário para o método finally identificar o procedimento.
            errorCounter++;
            // The finally block still runs, so the lines are written back and one retry may follow
            // before false is returned.
            return false;
        }
        finally
        {
            // Close reader
            if (reader != null)
            {
                reader.Close();
            }

            //deu erro
            if (hasError)
            {
                //  write new input stream
                File.WriteAllLines(inputFile, inputStream, Encoding.Default);

                //teve erro pela primeira vez
                if (errorCounter <= 1)
                {
                    // At most one retry runs, while errorCounter is 1 or less. Its return value is
                    // ignored, but it resets hasError, which decides the result below.
                    IsXmlOk(inputFile);
                    errorCounter = 0;
                }
            }
        }

        reader = null;
        inputStream = null;

        if (!hasError)
        {
            return true;
        }
        return false;
    }


}
