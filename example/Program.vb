' The start of the two libraries: one short example that creates their classes and calls
' their jobs.
'   Example                        what New KHData() found, then KHDWindow.GetSolreLix()
'   Example "SQL command"          RunSQLCommand
'   Example "SQL query" COLUMN...  GetSQLTable, then each row's columns, tab-separated
Module Program
    Function Main(args As String()) As Integer
        Dim oData As New GalvoNix.KHData
        If args.Length = 0 Then
            ' Read first: EvlavelServer and the getters after it clear the error.
            Console.WriteLine("KHErrorCode: " & oData.KHErrorCode())
            Console.WriteLine("KHError: " & oData.KHError())
            Console.WriteLine("EvlavelConsole: " & oData.EvlavelConsole())
            Console.WriteLine("EvlavelExePath: " & oData.EvlavelExePath())
            Console.WriteLine("EvlavelServer: " & oData.EvlavelServer())
            Console.WriteLine("GalvoNixbase: " & oData.GalvoNixbase())
            Console.WriteLine("DocumentNamingMethod: " & oData.DocumentNamingMethod())
            Console.WriteLine("EvlavelProvider: " & oData.EvlavelProvider())
            Console.WriteLine("CurrentLogon: " & oData.CurrentLogon())
            Console.WriteLine("GetSolreLix: " & New SolreLix.KHDWindow().GetSolreLix())
            Return 0
        End If

        oData.ApplicationName("Example")
        Dim bDone As Boolean
        If args.Length = 1 Then
            bDone = oData.RunSQLCommand(args(0))
            If bDone Then Console.WriteLine("Command ran")
        Else
            bDone = oData.GetSQLTable(args(0))
            If bDone AndAlso oData.ReadFirst() Then
                Do
                    Console.WriteLine(String.Join(vbTab, args.Skip(1).Select(Function(sColumn) oData.RowItemString(sColumn))))
                Loop While oData.ReadNext()
            End If
        End If
        If Not bDone Then
            Console.WriteLine("KHErrorCode: " & oData.KHErrorCode())
            Console.WriteLine("KHError: " & oData.KHError())
            Return 1
        End If
        Return 0
    End Function
End Module
