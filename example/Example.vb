' Writes the model, contexts, controller and views for each table DA lists, and for a custom query.
' Usage: Example.exe <server> <database> <user> <password> <output folder> [custom query]
Module Example
    Sub Main(args As String())
        Dim builder As New DA With {.Server = args(0), .Database = args(1), .UserID = args(2), .Password = args(3), .OutputFolder = args(4)}
        For Each table As DataRow In builder.GetTables().Rows
            Console.WriteLine(table("name"))
            builder.BuildDA(table("name"), DA.DataAdapterType.Table)
        Next
        If args.Length > 5 Then builder.BuildDA(args(5), DA.DataAdapterType.Custom)
    End Sub
End Module
