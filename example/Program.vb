'''<summary>
'''Fills a metadataDataSet with three books, prints those whose title or author contains
'''the word given on the command line (all of them without one), then saves the books to
'''books.xml and reads them back.
'''</summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim word As String = If(args.Length > 0, args(0), "")
        Dim books As New metadataDataSet()
        books.DataTable1.AddDataTable1Row("Dune", "Frank Herbert", "Dune", 1.0F, "A desert planet.", "Frank Herbert/Dune (1)", New Date(2024, 3, 5))
        books.DataTable1.AddDataTable1Row("Dune Messiah", "Frank Herbert", "Dune", 2.0F, "Twelve years on.", "Frank Herbert/Dune Messiah (2)", New Date(2024, 3, 6))
        Dim row As metadataDataSet.DataTable1Row = books.DataTable1.NewDataTable1Row()
        row.title = "Emma"
        row.name = "Jane Austen"
        row.series_index = 1.0F
        books.DataTable1.AddDataTable1Row(row)

        For Each book As metadataDataSet.DataTable1Row In books.DataTable1
            If (book.title.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0) _
                OrElse (book.name.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0) Then
                Dim modified As String = If(book.Islast_modifiedNull(), "no date", book.last_modified.ToString("yyyy-MM-dd"))
                Console.WriteLine("{0} | {1} | {2} | {3} | {4} | {5} | {6}", book.title, book.name, book.Expr1, book.series_index, book.text, book.path, modified)
            End If
        Next

        books.WriteXml("books.xml", XmlWriteMode.WriteSchema)
        Dim loaded As New metadataDataSet()
        loaded.ReadXml("books.xml")
        Console.WriteLine("{0} books read back from books.xml", loaded.DataTable1.Count)
    End Sub
End Module
