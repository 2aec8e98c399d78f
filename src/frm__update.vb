Imports ICSharpCode.SharpZipLib.Zip

Public Class frm__update


    Private Sub frm__update_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim fastZip As New FastZip()
        Dim strVersaoAtualizador As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision
        Try
            ' Apagar o arquivo Nistagmus.exe.old se existe
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\Nistagmus.exe.Old")
        Catch ex As Exception
            Err.Clear()
        End Try
        trm__atualizador.Interval = 16000
        trm__atualizador.Start()
        Do While trm__atualizador.Tag = "" And Not (Dir(My.Application.Info.DirectoryPath & "\Nistagmus.exe", FileAttribute.Archive) = "")
            My.Application.DoEvents()
            Try
                ' Apagar o arquivo Nistagmus.exe.old se existe
                If Dir(My.Application.Info.DirectoryPath & "\Nistagmus.exe.Old", FileAttribute.Archive) <> "" Then My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\Nistagmus.exe.Old")
                ' Renomear o arquivo Nistagmus.exe para Nistagmus.exe.Old
                My.Computer.FileSystem.RenameFile(My.Application.Info.DirectoryPath & "\Nistagmus.exe", "Nistagmus.exe" & ".Old")
            Catch ex As Exception
                Err.Clear()
            End Try
        Loop
        trm__atualizador.Stop()
        trm__atualizador.Tag = ""
        trm__atualizador.Interval = 2000
        trm__atualizador.Start()
        Do While trm__atualizador.Tag = ""
            My.Application.DoEvents()
        Loop
        trm__atualizador.Stop()
        If Dir(My.Application.Info.DirectoryPath & "\Nistagmus.exe.Old", FileAttribute.Archive) = "" Then
            'O arquivo Nistagmus.exe.old não existe. Significa que o executável Nistagmus.exe está aberto e não pôde ser renomeado.
            'Não é possível prosseguir com a atualização.
            MsgBox("O arquivo Nistagmus.exe não pode ser atualizado." & vbCrLf & _
                   "A Atualização será cancelada." & vbCrLf, _
                    MsgBoxStyle.Information, My.Application.Info.AssemblyName & " " & strVersaoAtualizador)
            End
        End If
        If Not Dir(My.Application.Info.DirectoryPath & "\update.zip", FileAttribute.Archive) = "" Then
            'Expandir o arquivo zip de atualização
            Try
                fastZip.ExtractZip(My.Application.Info.DirectoryPath & "\update.zip", My.Application.Info.DirectoryPath & "\", "")
            Catch ex As Exception
                'O arquivo zip não pôde ser expandido: colocar o executável antigo Nistagmus.exe de volta no lugar.
                My.Computer.FileSystem.MoveFile(My.Application.Info.DirectoryPath & "\Nistagmus.exe.Old", My.Application.Info.DirectoryPath & "\Nistagmus.exe", True)
                MsgBox("O arquivo de atualização update.zip não pôde ser expandido." & vbCrLf & _
                       ex.Message & vbCrLf & _
                       "A Atualização será cancelada.", _
                        MsgBoxStyle.Information, My.Application.Info.AssemblyName & " " & strVersaoAtualizador)
                End
            End Try
            'Apagar o arquivo zip de atualização
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\update.zip")
            'Apagar o executável antigo Nistagmus.exe.Old 
            Try
                My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\Nistagmus.exe.Old")
            Catch ex As Exception
                Err.Clear()
            End Try
            'Apagar o arquivo de histórico de atualização version.txt se existir (que deve ser existir, mas ...)
            If Not Dir(My.Application.Info.DirectoryPath & "\version.txt", FileAttribute.Archive) = "" Then My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\version.txt")
            'Atualização executada.
            MsgBox("A atualização foi realizada com sucesso." & vbCrLf & _
                   "O software Nistagmus será iniciado." & vbCrLf, _
                    MsgBoxStyle.Information, Nothing)
            'Executar o novo programa Nistagmus.exe
            System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\Nistagmus.exe")
        Else
            'Não existe arquivo zip de atualização ...
            'colocar o executável antigo Nistagmus.exe no lugar do arquivo desatualizado.
            My.Computer.FileSystem.RenameFile(My.Application.Info.DirectoryPath & "\Nistagmus.exe.Old", "Nistagmus.exe")
            'Não existe arquivo de atualização.
            MsgBox("O arquivo de atualização update.zip não foi encontrado dentro" & _
                   " da pasta do software Nistagmus." & vbCrLf & _
                   "O arquivo update.zip deveria estar na pasta: " & vbCrLf & _
                   My.Application.Info.DirectoryPath & vbCrLf & _
                   "A Atualização será cancelada.", _
                    MsgBoxStyle.Information, My.Application.Info.AssemblyName & " " & strVersaoAtualizador)
        End If
        End
    End Sub

    Private Sub trm__atualizador_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trm__atualizador.Tick
        On Error GoTo erro_trm__atualizador_Tick
        trm__atualizador.Tag = "Timeout"
        trm__atualizador.Stop()
        Exit Sub
erro_trm__atualizador_Tick:
        MsgBox("Erro:" & Err.Number & " (" & Err.Description & ")" & vbCrLf & _
               "No procedimento: [" & System.Reflection.MethodBase.GetCurrentMethod().Name & "]" & vbCrLf & _
               "Módulo:  [" & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "]" & vbCrLf, _
               MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
    End Sub
End Class
