/*
 * Runs the ISOXML export window. The user first picks a destination folder, which enables the
 * export button. Export then loads the field list from the JSON file, merges repeated fields and
 * hands the list to ISOXML_EXPORT, using the check box to choose segment subdivision. A target
 * path that is too long is mapped to a free drive letter through Subst for the duration of the
 * export. The result is written to retorno.txt in the data folder as 1 or 0, and the program then
 * exits.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using AGK_Translation_Loader;
using Newtonsoft.Json;
using Ookii.Dialogs.WinForms;
using Teltano.FieldData;
using Teltano.ISOXML;

namespace AGK_ISOXML;
public partial class EXPORT : Form
{
    internal string _pathPlugins = @"C:\Teltano\AgroCAD\ADAPT\Plugins";
    /// <summary>
    /// Drive letter used for the Subst mapping. The export handler and FormClosing share it, so a
    /// mapping still active when the form closes is removed there.
    /// </summary>
    char letra = 'A';
    string secret = "YOUR_SECRET_HERE";

    public EXPORT()
    {
        InitializeComponent();
        // Replaces the designer texts with translated strings; the version label appends
        // ProductVersion.
        Text = I18n.TXT("@Isoxml_EXP_NAME");
        lbVersao.Text = I18n.TXT("@VERSAO") + ": " + ProductVersion;
        gbFolder.Text = I18n.TXT("@Brimeto_EXP_FOLDER");
        ckbSegmenta.Text = I18n.TXT("@Subdividir_Segmentos");

        btnExportar.Text = I18n.TXT("@JD_EXP_btnExportar");
        btnSair.Text = I18n.TXT("@JD_EXP_btnSair");
    }

    /// <summary>
    /// Clicar no botão Exportar
    /// </summary>
    private void btnExport_Click(object sender, EventArgs e)
    {
        Exception exp = new Exception();
        bool retorno = false;
        string file = Program.jsonFile;
        // Falls back to agkexport.json in the data folder when Program.jsonFile is empty.
        if (string.IsNullOrEmpty(file)) { file = Utils._DadosPath + "\\agkexport.json"; }

        List<Field> fieldDataList = [];
        //carregar os dados a serem exportados do JSON para o formato do FIELDDATA
        if (File.Exists(file))
        {
            fieldDataList = JsonConvert.DeserializeObject<List<Field>>(File.ReadAllText(file));
            //Verifica se existe campo duplicado (poligonos com o mesmo nome e número do contorno = criança ou bebê) e os funde - nota técnica 003/2021
            fieldDataList = fieldDataList.MergeRepeatedFields();
        }
        // A missing file or an empty list skips the export. retorno then stays false, so the error
        // box and a 0 in retorno.txt follow.
        if (fieldDataList.Count > 0)
        {
            //desativar os controles
            StatusControles(false);

            #region atividades exclusivas
            //cancelar o Mapeamento do drive letra
            try { Subst.UnmapDrive(letra); } catch { }
            //montar driver letra
            string target = txtCaminho.Text;
            // Targets longer than 150 characters are replaced by a free drive letter mapped onto
            // them, so the export writes under a root such as E:\. The unmap just before clears
            // any mapping left on the letter and ignores errors.
            if (txtCaminho.Text.Length > 150)
            {
                letra = Subst.GetAvailable();
                Subst.MapDrive(letra, txtCaminho.Text);
                target = letra + ":\\";
            }

            #region Exportar os dados do FiefData para ISOXML
            //antes de exportar, verifica se a pasta não tem o arquivo TASKDATA.XML para então perguntar se deja substituir
            if (File.Exists(Path.Combine(target, "TASKDATA", "TASKDATA.XML")))
            {
                // Answering No empties the existing TASKDATA folder, deleting its top-level files
                // only and leaving subfolders. Answering Yes keeps those files for the new export.
                if (MessageBox.Show(I18n.TXT("@MergeFolder"), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                {
                    //limpa os arquivos existentes na pasta
                    foreach (string file2 in Directory.GetFiles(Path.Combine(target, "TASKDATA")))
                    {
                        File.Delete(file2);
                    }
                }
            }


            ISOXML_EXPORT iso = new ISOXML_EXPORT(secret, _pathPlugins, target, Program.produto);
            retorno = iso.ExportISOXML(fieldDataList, ckbSegmenta.Checked);
            // Kept so that a failed export can show the exporter's own exception message in the
            // error box below.
            exp = iso._exception;
            #endregion

            //cancelar o Mapeamento do drive letra
            try { Subst.UnmapDrive(letra); } catch { }
            //reativar os controles
            StatusControles(true);
            
            #endregion                                 
        }

        // The success box appears only for the three product codes listed, but every product gets
        // 1 in retorno.txt, overwriting earlier content.
        if (retorno) { 
            if (Program.produto == "/AGROCAD" | Program.produto == "/4AGRI" | Program.produto == "/LP") {
                MessageBox.Show(I18n.TXT("@JD_EXP_EXPORTACAO_OK"), Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            //avisar o dllPRODUTO que deu certo!
            using (StreamWriter sw = new StreamWriter(Utils._DadosPath + "\\retorno.txt", false))
            {
                sw.Write("1");
            }
        }
        else
        {
            MessageBox.Show(I18n.TXT("@JD_EXP_Erro_EXPORT") + "\n\n" + exp?.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            //avisar o dllPRODUTO que NÃO deu certo!
            using (StreamWriter sw = new StreamWriter(Utils._DadosPath + "\\retorno.txt", false))
            {
                sw.Write("0");
            }
        }
        // Both the success and the failure path end the program here.
        Utils.Exit();
    }

    private void btnSair_Click(object sender, EventArgs e)
    {
        Utils.Exit();
    }

    private void btnFolder_Click(object sender, EventArgs e)
    {
        string sfolder = txtCaminho.Text;
        if (string.IsNullOrEmpty(sfolder))
        {
            sfolder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
        }
        sfolder += @"\";

        VistaFolderBrowserDialog fbd = new()
        {
            Description = I18n.TXT("@Isoxml_EXP_VISUAL_lbStatus_Pasta"),
            ShowNewFolderButton = true,
            UseDescriptionForTitle = true
        };
        if (fbd.ShowDialog() == DialogResult.OK)
        {
            // A chosen folder that holds a TASKDATA subfolder, or that is TASKDATA itself, is
            // reduced to its parent. For example, picking C:\out or C:\out\TASKDATA both give
            // C:\out, which matches the TASKDATA\TASKDATA.XML check in the export handler.
            if (Directory.Exists(Path.Combine(fbd.SelectedPath, "TASKDATA")))
            {
                fbd.SelectedPath = Path.Combine(fbd.SelectedPath, "TASKDATA");
            }
            //Evitar duplicação da pasta TASKDATA
            if (fbd.SelectedPath.EndsWith(@"\TASKDATA".Replace('\\', Path.DirectorySeparatorChar)))
            {
                sfolder = fbd.SelectedPath.Substring(0, fbd.SelectedPath.LastIndexOf(@"\TASKDATA".Replace('\\', Path.DirectorySeparatorChar)));
            }
            else
            {
                sfolder = fbd.SelectedPath;
            }

            txtCaminho.Text = sfolder;
            // Export stays disabled until a folder has been chosen here.
            btnExportar.Enabled = true;
            sfolder += @"\";
        }
                      
    }

    void StatusControles(bool status)
    {
        // Only the form's direct children are toggled. The folder text box and button follow their
        // group box.
        foreach (Control c in Controls)
        {
            c.Enabled = status;
        }
    }

    private void EXPORT_FormClosing(object sender, FormClosingEventArgs e)
    {
        // Removes a drive mapping still held on letra when the window closes; a failing unmap is
        // ignored.
        try { Subst.UnmapDrive(letra); } catch { }
    }
}
