' Substituto do programa principal Nistagmus.exe, que o Atualizador atualiza e que não está aqui.
' Só diz que foi iniciado, na saída padrão que herda do Atualizador.
Module Nistagmus
    Sub Main()
        Console.WriteLine("Nistagmus iniciado.")
    End Sub
End Module
