' Attaches, removes and opens files linked to the case shown on the form, with the user table
' IXVINOR_DOSSIER_PJ holding one record per attachment. AddPJ copies the chosen file into the
' company attachment folder under a name built from the case code, the new record code and the
' file name, and stores that path in U_FileAccess. OpenPJ and RemovePJ read that path back from
' the record behind the row selected in ZeGridPJ. AddPJ and RemovePJ reload the grid through
' LoadPJ after changing the table, and all three log exceptions instead of rethrowing them.
Imports System.IO
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Partial Public Class frmDossier

    Private Sub AddPJ()
        Try
            Dim frmProg As New frmMessageBulle

            ' The case code becomes both U_Dossier and the prefix of the stored file name.
            Dim Dossier As String = DirectCast(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString

            Dim Utable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_DOSSIER_PJ")

            frmProg.frmMessageBulle_Load(Nothing, Nothing)
            frmProg.OpaciteNominale = 128
            frmProg.SetOpacite(0)

            ' The bubble starts 200 px left of centre and then moves to centre: with a 1920 px
            ' work area and a 400 px form, Left starts at 560 and the target is 760.
            frmProg.Top = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - frmProg.Height - 100
            frmProg.Left = (System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - frmProg.Width) / 2 - 200
            frmProg.SetInfos("Veuillez sélectionner une pièce jointe")
            frmProg.BackGround_Move((System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - frmProg.Width) / 2, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - frmProg.Height - 100, 3)
            frmProg.GoUp()
            frmProg.TopMost = True
            frmProg.Show()

            ' The loop runs 91 times at 10 ms, about 0.9 s of message pumping, so the bubble can
            ' paint and move before the modal dialog blocks the thread.
            For i As Integer = 0 To 90
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next

            Dim SelectPJ As OpenFileDialog = New OpenFileDialog
            SelectPJ.Title = "Sélection de la pièce jointe"
            ' Opens in the folder of the last picked file, falling back to the startup path.
            SelectPJ.InitialDirectory = LocalGetSetting("SD-One", "Config", "RepertoireEtat", System.Windows.Forms.Application.StartupPath)
            SelectPJ.Filter = "Tous les fichiers (*.*)|*.*"
            SelectPJ.AutoUpgradeEnabled = False

            Dim FilePath As String
            Dim FileExt As String
            Dim FileName As String
            If SelectPJ.ShowDialog = Windows.Forms.DialogResult.OK Then
                FilePath = SelectPJ.FileName
                ' For C:\Docs\rapport.v2.pdf this gives FileExt "pdf" and FileName
                ' "rapport.v2.pdf". With no dot anywhere in the path, LastIndexOf returns -1 and
                ' FileExt becomes the whole path.
                FileExt = FilePath.Substring(FilePath.LastIndexOf(".") + 1, FilePath.Length - (FilePath.LastIndexOf(".") + 1))
                FileName = FilePath.Substring(FilePath.LastIndexOf("\") + 1, FilePath.Length - (FilePath.LastIndexOf("\") + 1))
                LocalSaveSetting("SD-One", "Config", "RepertoireEtat", FilePath.Substring(0, FilePath.LastIndexOf("\")))
            Else
                SelectPJ.Dispose()
                frmProg.Close()
                Exit Sub
            End If
            SelectPJ.Dispose()

            Dim tmpCode As Integer = clsDossierPJ.GetNextCode

            ' The record's code is part of the stored name, so a file attached again under the same
            ' name gets its own copy.
            If File.Exists(SBOcomp.AttachMentPath & "\" & Dossier & "_" & tmpCode & "_" & FileName) = False Then
                ' If the target already exists, nothing is copied and the record points to the
                ' existing file.
                File.Copy(FilePath, SBOcomp.AttachMentPath & "\" & Dossier & "_" & tmpCode & "_" & FileName)
            End If

            Utable.Code = tmpCode.ToString
            Utable.Name = Utable.Code
            Utable.UserFields.Fields.Item("U_Dossier").Value = Dossier
            Utable.UserFields.Fields.Item("U_FileName").Value = FileName
            Utable.UserFields.Fields.Item("U_FileExt").Value = FileExt
            Utable.UserFields.Fields.Item("U_FileAccess").Value = SBOcomp.AttachMentPath & "\" & Dossier & "_" & tmpCode & "_" & FileName

            ' On failure only a message is shown, the copied file stays in the folder, and the
            ' grid is still reloaded.
            If Utable.Add() <> 0 Then
                SBOapp.MessageBox("Impossible d'affecter la pièce jointe au dossier. " & SBOcomp.GetLastErrorDescription)
            End If

            ' Slides the bubble past the right edge, then pumps messages for about 0.2 s before
            ' closing it.
            frmProg.BackGround_Move(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width + 5, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - frmProg.Height - 100, 3)
            frmProg.GoAway()

            For i As Integer = 0 To 20
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next

            frmProg.Close()

            LoadPJ()
        Catch ex As Exception
            LogError("frmDossier.AddPJ", ex, "")
        End Try
    End Sub

    Private Sub RemovePJ()
        Try
            Dim GChoix As SAPbouiCOM.Grid = SboFormItems.Item("ZeGridPJ").Specific
            ' Takes the first selected row in row order, and GetDataTableRowIndex maps that grid
            ' row to its data table row before Code is read.
            Dim Row As Integer = GChoix.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
            Dim Code As String = GChoix.DataTable.GetValue("Code", GChoix.GetDataTableRowIndex(Row))

            Dim UTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_DOSSIER_PJ")

            If UTable.GetByKey(Code) Then
                ' The path is read before Remove, because the record is gone afterwards.
                Dim FilePath As String = UTable.UserFields.Fields.Item("U_FileAccess").Value.ToString

                If UTable.Remove <> 0 Then
                    SBOapp.MessageBox("Impossible de supprimer la pièce jointe sélectionner : " & SBOcomp.GetLastErrorDescription)
                Else
                    ' The file stays while another attachment of the case, still in the grid, points to it.
                    If File.Exists(FilePath) AndAlso Enumerable.Range(0, GChoix.DataTable.Rows.Count).Count(Function(i) CStr(GChoix.DataTable.GetValue("Chemin", i)) = FilePath) = 1 Then
                        File.Delete(FilePath)
                    End If
                End If
            End If

            LoadPJ()
        Catch ex As Exception
            LogError("frmDossier.RemovePJ", ex, "")
        End Try
    End Sub

    Private Sub OpenPJ()
        Try
            Dim GChoix As SAPbouiCOM.Grid = SboFormItems.Item("ZeGridPJ").Specific
            Dim Row As Integer = GChoix.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
            Dim Code As String = GChoix.DataTable.GetValue("Code", GChoix.GetDataTableRowIndex(Row))

            Dim UTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_DOSSIER_PJ")

            If UTable.GetByKey(Code) Then
                Dim FilePath As String = UTable.UserFields.Fields.Item("U_FileAccess").Value.ToString

                ' Process.Start on a file path opens it in the application the shell associates
                ' with its extension.
                Process.Start(FilePath)
            End If
        Catch ex As Exception
            LogError("frmDossier.OpenPJ", ex, "")
        End Try
    End Sub

End Class
