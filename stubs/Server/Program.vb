' Starts the stand-ins of stubs/: the SQL Server stand-in and the GLS stand-in.
' Arguments: TDS-port GLS-port CATALOG=script[,script...] ...
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim catalogs As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        For Each arg In args.Skip(2)
            Dim parts = arg.Split("="c, 2)
            catalogs(parts(0)) = parts(1).Split(","c)
        Next
        Dim tds As New TdsServer(Integer.Parse(args(0)), catalogs)
        Dim gls As New GlsServer(Integer.Parse(args(1)))
        Dim glsThread As New Thread(AddressOf gls.Run) With {.IsBackground = True}
        glsThread.Start()
        Console.WriteLine("stand-ins listening: SQL Server on " & args(0) & ", GLS on " & args(1))
        tds.Run()
    End Sub
End Module
