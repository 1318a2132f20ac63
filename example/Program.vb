' Adds each argument, Name=phone1,phone2, as a person, lists them, and writes the data set as XML.
Module Program
    Function Main(args As String()) As Integer
        Dim ds As New testDataSet()
        Try
            For Each arg In args
                ' The limit of 2 keeps any later "=" in the phone part, so "Ann=555=1" yields the
                ' phone "555=1"; an argument with no "=" gives one part and a person without
                ' phones.
                Dim parts = arg.Split({"="c}, 2)
                Dim person = ds.People.AddPeopleRow(parts(0))
                If parts.Length > 1 Then
                    ' RemoveEmptyEntries drops blanks, so "Ann=" adds no phones and "Ann=1,,2"
                    ' adds two.
                    For Each phone In parts(1).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                        ds.Phones.AddPhonesRow(person, phone)
                    Next
                End If
            Next
        Catch e As ArgumentException
            ' Names over 255 characters raise ArgumentException, which ends the run with code 1
            ' before anything is listed.
            Console.Error.WriteLine(e.Message)
            Return 1
        End Try
        For Each person In ds.People
            Console.WriteLine("{0} {1}: {2}", person.ID, person.PersonName,
                              String.Join(", ", person.GetPhonesRows().Select(Function(p) p.Phone)))
        Next
        ' With the schema included, the XML can be read back into a fresh data set.
        ds.WriteXml(Console.Out, XmlWriteMode.WriteSchema)
        Console.WriteLine()
        Return 0
    End Function
End Module
