' Plain stand-in for Windows' net.exe, only for the two "net use" calls of Form1
' (ConectarUNCAsync and btnDesconectarUNC_Click). No share can be reached here: a connection is
' only recorded, without its password, in net-connections.txt beside this program.
Imports System.IO

Module Program

    Function Main(args As String()) As Integer
        Dim registro As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "net-connections.txt")
        ' Mono splits a quoted "\\server\share" as a shell would, into \server\share.
        If args.Length = 4 AndAlso args(0).ToLowerInvariant() = "use" AndAlso args(1).StartsWith("\") AndAlso args(2).ToLowerInvariant().StartsWith("/user:") Then
            File.AppendAllText(registro, "\\" & args(1).TrimStart("\"c) & " " & args(2).Substring(6) & Environment.NewLine)
            Console.WriteLine("The command completed successfully.")
            Return 0
        End If

        If String.Join(" ", args).ToLowerInvariant() = "use * /delete /y" Then
            Dim conexiones As String() = If(File.Exists(registro), File.ReadAllLines(registro), New String() {})
            If conexiones.Length = 0 Then Console.WriteLine("There are no entries in the list.")
            For Each conexion As String In conexiones
                Console.WriteLine(conexion.Split(" "c)(0) & " was deleted successfully.")
            Next
            File.Delete(registro)
            Return 0
        End If

        Console.Error.WriteLine("System error: the syntax of this command is: NET USE [\\server\share /user:name password | * /delete /y]")
        Return 1
    End Function

End Module
