/*
 * Performs the same ISOXML export without a window, for a folder path passed in as text. It loads
 * the field list from the JSON file, maps a long path to a free drive letter, exports without
 * segment subdivision, writes 1 or 0 to retorno.txt and exits. Unlike the form, it does not merge
 * repeated fields and does not ask about an existing TASKDATA folder.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using Teltano.FieldData;
using Teltano.ISOXML;

namespace AGK_ISOXML;

public class EXPORT_NOFORM
{
    internal string _pathPlugins = @"C:\Teltano\AgroCAD\ADAPT\Plugins";
    char letra = 'A';
    string secret = "YOUR_SECRET_HERE";

    public EXPORT_NOFORM()
    {
    }

    internal void ExportISOXML_Background( string txtCaminho)
    {
        bool retorno = false;
        bool lanUnlan = false;

        string file = Program.jsonFile;
        if (string.IsNullOrEmpty(file)) { file = Utils._DadosPath + "\\agkexport.json"; }

        List<Field> fieldDataList = [];
        //carregar os dados a serem exportados do JSON para o formato do FIELDDATA
        if (File.Exists(file))
        {
            fieldDataList = JsonConvert.DeserializeObject<List<Field>>(File.ReadAllText(file));
        }
        if (fieldDataList.Count > 0)
        {

            #region atividades exclusivas
            //montar driver letra
            string target = txtCaminho;
            if (txtCaminho.Length > 150)
            {
                letra = Subst.GetAvailable();
                Subst.MapDrive(letra, txtCaminho);
                target = letra + ":\\";
                // Records that this call made the mapping, so the mapping is removed after the
                // export only in that case.
                lanUnlan = true;
            }
            //quando envia digitando o drive, fica com problema, então arruma aqui
            if ((target.Length == 2 & target.EndsWith(":")) | (target.Length == 3 & target.EndsWith("\"")))
            {
                target = target.Substring(0, 1) + ":\\";
            }

            #region Exportar os dados do FiefData para ISOXML                                                             
            ISOXML_EXPORT iso = new ISOXML_EXPORT(secret, _pathPlugins, target, Program.produto);
            retorno = iso.ExportISOXML(fieldDataList, false);
            #endregion

            if (lanUnlan){ Subst.UnmapDrive(letra); }
            #endregion            
        }

        // When there are no fields or the export fails, 0 is written; no message is shown in
        // either case.
        if (retorno)
        {
            //avisar o dllPRODUTO que deu certo!
            using (StreamWriter sw = new StreamWriter(Utils._DadosPath + "\\retorno.txt", false))
            {
                sw.Write("1");
            }
        }
        else
        {
            //avisar o dllPRODUTO que NÃO deu certo!
            using (StreamWriter sw = new StreamWriter(Utils._DadosPath + "\\retorno.txt", false))
            {
                sw.Write("0");
            }
        }
        Utils.Exit();
    }

}
