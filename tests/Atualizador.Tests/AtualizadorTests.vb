' Executa o Atualizador.exe compilado com o mono, numa pasta temporária nova, no display do Xvfb,
' e responde à caixa de mensagem com o xdotool. Os testes partilham o display: não correm em paralelo.
Public Class AtualizadorTests

    ' bin/<Configuração>/net10.0 deste projeto -> pasta raiz do repositório
    Private Shared ReadOnly pastaBin As DirectoryInfo = New DirectoryInfo(Path.TrimEndingDirectorySeparator(AppContext.BaseDirectory)).Parent
    ''' <summary>
    ''' pastaBin is the configuration folder, so its Name selects the same configuration in the
    ''' other build outputs; the four Parents climb through bin, the test project folder and tests
    ''' to reach the root.
    ''' </summary>
    Private Shared ReadOnly pastaRaiz As String = pastaBin.Parent.Parent.Parent.Parent.FullName
    ''' <summary>
    ''' The updater and the stub are both taken from their net48 output, for example
    ''' src/bin/Debug/net48 when the tests run in Debug.
    ''' </summary>
    Private Shared ReadOnly pastaAtualizador As String = Path.Combine(pastaRaiz, "src", "bin", pastaBin.Name, "net48")
    Private Shared ReadOnly exeNistagmus As String = Path.Combine(pastaRaiz, "stubs", "Nistagmus", "bin", pastaBin.Name, "net48", "Nistagmus.exe")

    ''' <summary>
    ''' This is an instance field, and xUnit creates a new class instance for each test, so every
    ''' test works in its own new temporary folder.
    ''' </summary>
    Private ReadOnly pasta As String = Directory.CreateTempSubdirectory("Atualizador").FullName

    Public Sub New()
        ' Only the updater and its zip library are copied here; each test then adds whichever of
        ' Nistagmus.exe, update.zip or version.txt its case needs.
        For Each arquivo In {"Atualizador.exe", "ICSharpCode.SharpZipLib.dll"}
            File.Copy(Path.Combine(pastaAtualizador, arquivo), Path.Combine(pasta, arquivo))
        Next
    End Sub

    ' Executa o Atualizador, responde OK à caixa de mensagem e devolve o título dela e a saída do processo.
    Private Function Executar() As (Titulo As String, Saida As String)
        ' Standard output is redirected so the test can read what the started Nistagmus writes to
        ' the output it inherits.
        Dim info As New ProcessStartInfo("mono", "Atualizador.exe") With {.WorkingDirectory = pasta, .RedirectStandardOutput = True}
        info.Environment("MONO_IOMAP") = "all"
        ' --sync makes xdotool wait for a window whose name starts with Atualizador, print that
        ' name, which becomes Titulo, and press Return in it to dismiss the box.
        Using atualizador = Process.Start(info), xdotool = Process.Start(New ProcessStartInfo("xdotool", "search --sync --name ^Atualizador getwindowname key --window %1 Return") With {.RedirectStandardOutput = True})
            ' Reading starts before the waits so that a full output pipe cannot stall the updater.
            Dim saida = atualizador.StandardOutput.ReadToEndAsync()
            Dim apareceu = xdotool.WaitForExit(60000)
            If Not apareceu Then xdotool.Kill()
            ' Kill(True) also ends any child process the updater started.
            If Not atualizador.WaitForExit(60000) Then atualizador.Kill(True)
            Assert.True(apareceu AndAlso atualizador.HasExited AndAlso xdotool.ExitCode = 0, "A caixa de mensagem não apareceu.")
            Return (xdotool.StandardOutput.ReadToEnd().Trim(), saida.Result)
        End Using
    End Function

    Private Function Caminho(arquivo As String) As String
        Return Path.Combine(pasta, arquivo)
    End Function

    <Fact>
    Public Sub Atualiza_com_update_zip_e_inicia_o_novo_executavel()
        ' The old executable is plain text, so the later byte comparison shows whether it was
        ' really replaced.
        File.WriteAllText(Caminho("Nistagmus.exe"), "executável antigo")
        File.WriteAllText(Caminho("version.txt"), "1.0")
        Using zip = ZipFile.Open(Caminho("update.zip"), ZipArchiveMode.Create)
            zip.CreateEntryFromFile(exeNistagmus, "Nistagmus.exe")
            ' This empty extra entry checks that every entry is extracted, not only the
            ' executable.
            zip.CreateEntry("leiame.txt")
        End Using

        Dim resultado = Executar()

        Assert.Equal(File.ReadAllBytes(exeNistagmus), File.ReadAllBytes(Caminho("Nistagmus.exe")))
        Assert.True(File.Exists(Caminho("leiame.txt")))
        Assert.False(File.Exists(Caminho("update.zip")) Or File.Exists(Caminho("Nistagmus.exe.Old")) Or File.Exists(Caminho("version.txt")))
        Assert.Contains("Nistagmus iniciado.", resultado.Saida)
    End Sub

    <Fact>
    Public Sub Sem_update_zip_repoe_o_executavel_antigo()
        File.WriteAllText(Caminho("Nistagmus.exe"), "executável antigo")

        Executar()

        Assert.Equal("executável antigo", File.ReadAllText(Caminho("Nistagmus.exe")))
        Assert.False(File.Exists(Caminho("Nistagmus.exe.Old")))
    End Sub

    <Fact>
    Public Sub Com_update_zip_corrompido_repoe_o_executavel_antigo()
        File.WriteAllText(Caminho("Nistagmus.exe"), "executável antigo")
        ' A text file named update.zip cannot be opened as a zip, which forces the failure path.
        File.WriteAllText(Caminho("update.zip"), "zip")

        Dim resultado = Executar()

        Assert.Equal("Atualizador 1.0.0.0", resultado.Titulo)
        Assert.Equal("executável antigo", File.ReadAllText(Caminho("Nistagmus.exe")))
        Assert.False(File.Exists(Caminho("Nistagmus.exe.Old")))
        Assert.Equal("zip", File.ReadAllText(Caminho("update.zip")))
    End Sub

    <Fact>
    Public Sub Sem_o_executavel_cancela_a_atualizacao()
        File.WriteAllText(Caminho("update.zip"), "zip")
        Dim antes = Directory.GetFiles(pasta)

        Dim resultado = Executar()

        Assert.Equal("Atualizador 1.0.0.0", resultado.Titulo)
        ' An identical file list and empty output show that nothing was changed or started.
        Assert.Equal(antes, Directory.GetFiles(pasta))
        Assert.Equal("zip", File.ReadAllText(Caminho("update.zip")))
        Assert.Equal("", resultado.Saida)
    End Sub
End Class
