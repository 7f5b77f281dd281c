''' <summary>
''' Lists the smart-card readers and loads the inserted card for the AddressType given on the
''' command line (MOI_AID when none is given), printing what was read.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim addressType As String = If(args.Length > 0, args(0), "MOI_AID")
        Try
            Dim readers As SmartCardManipulate = New SmartCardManipulate().get_list_of_reader()
            Console.WriteLine("Readers : " & String.Join(", ", readers.ListOfSmartCardReader))
            Dim card As PeopleData = New PeopleData().load_data("", addressType)
            Console.WriteLine("PID         : " & card.pid)
            Console.WriteLine("Name        : " & card.title & " " & card.fname & " " & card.mname & " " & card.lname)
            Console.WriteLine("English name: " & card.e_title & " " & card.e_fname & " " & card.e_mname & " " & card.e_lname)
            Console.WriteLine("Sex         : " & card.sex)
            Console.WriteLine("Birth date  : " & card.dob)
            Console.WriteLine("Issue date  : " & card.date_issue)
            Console.WriteLine("Expire date : " & card.date_expire)
            Console.WriteLine("Address     : " & card.address)
            If card.image IsNot Nothing Then Console.WriteLine("Photo bytes : " & card.image.Length)
        Catch ex As Exception
            Console.WriteLine("Error : " & ex.Message)
            Environment.ExitCode = 1
        End Try
    End Sub
End Module
