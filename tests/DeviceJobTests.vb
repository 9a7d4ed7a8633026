Imports Exa.OBERON.Devices
Imports Exa.OBERON.Devices.FiscalModule.Driver_FiscalModule_UniversalInterface
Imports Exa.Basic.Exceptions

''' <summary>
''' Each test opens a driver whose device log holds only the commands sent after opening, so the
''' expected logs list just the job's own commands.
''' </summary>
Public Class DeviceJobTests

    <Fact>
    Public Sub Display_Pads_Both_Rows_To_20_And_Cuts_A_Longer_One()
        Dim Driver = Open_Driver()

        ' Both rows are fitted to 20 characters. "Hello" is padded with 15 spaces. The
        ' 25-character second row keeps its first 20, "Total to pay: " (14) plus "1234.5" (6).
        ' ClearDisplay with 0 comes first.
        Assert.True(Driver.Display_ShowText("Hello", "Total to pay: 1234.56 EUR").Result)

        Assert.Equal({"ClearDisplay|0", "DisplayTextAt|1\t1\tHello               ", "DisplayTextAt|2\t1\tTotal to pay: 1234.5"}, Device_Log())
    End Sub

    <Fact>
    Public Sub Display_Refused_By_The_Device_Answers_Its_Error_And_Shows_Nothing()
        ' The argument makes ClearDisplay answer error 213. Because the clear runs before any
        ' text, the failure ends the job and no DisplayTextAt is sent.
        Dim Driver = Open_Driver("ClearDisplay|*|213|")

        Dim Answer = Driver.Display_ShowText("Hello", "World")

        Assert.False(Answer.Result)
        Assert.Equal(213, Answer.ErrNumber)
        Assert.Equal("Device error: 213 - Printer is damaged or command not supported.", Answer.Description)
        Assert.DoesNotContain(Device_Log(), Function(Line) Line.StartsWith("DisplayTextAt"))
    End Sub

    <Fact>
    Public Sub CashDrawer_Opens_With_The_Operator_Or_Administrator_PIN()
        Dim Driver = Open_Driver()

        ' The default PIN setting opens the drawer with argument 1, and the administrator setting
        ' opens it with 2. The command name is spelled as the device log shows it.
        Assert.True(Driver.CashDrawer_Open(False).Result)
        Driver.Fiscal_Printer.CashDrawer_CanOpen_PIN = FiscalPrinter.Driver_Common.enum_CashDrawer_CanOpen_PIN.Operator_Administrator_PIN
        Assert.True(Driver.CashDrawer_Open(False).Result)

        Assert.Equal({"CashDraverOpen|1", "CashDraverOpen|2"}, Device_Log())
    End Sub

    <Fact>
    Public Sub NoFiscalDocument_Prints_Each_Line_Cut_To_The_Row_Between_Begin_And_End()
        Dim Driver = Open_Driver()
        ' The text holds a blank line, a 43-character line and a trailing newline. The log shows
        ' that empty lines print nothing and the long line is cut to 42 characters.
        ' Journal_Last_PrintedText still keeps the whole uncut text.
        Dim Text = "Service note" & vbNewLine & vbNewLine & New String("x"c, 40) & "END" & vbNewLine

        Assert.True(Driver.Print_NoFiscalDocument(Text).Result)

        Assert.Equal({"BeginNonFiscal|", "PrintNormal|Service note", "PrintNormal|" & New String("x"c, 40) & "EN", "EndNonFiscal|1"}, Device_Log())
        Assert.Equal(Text, Driver.Fiscal_Data.Journal_Last_PrintedText)
    End Sub

    <Fact>
    Public Sub NoFiscalDocument_Line_Refused_By_The_Device_Ends_The_Document_And_Answers_Its_Error()
        ' The second line is refused with 213. The third line is never sent, but EndNonFiscal
        ' still closes the document, and the answer carries the device's code.
        Dim Driver = Open_Driver("PrintNormal|second|213|")

        Dim Answer = Driver.Print_NoFiscalDocument("first" & vbNewLine & "second" & vbNewLine & "third")

        Assert.False(Answer.Result)
        Assert.Equal(213, Answer.ErrNumber)
        Assert.Equal({"BeginNonFiscal|", "PrintNormal|first", "PrintNormal|second", "EndNonFiscal|1"}, Device_Log())
    End Sub

    <Fact>
    Public Sub NoFiscalDocument_Sends_Nothing_For_No_Text_Or_No_Printer()
        Dim Driver = Open_Driver()

        ' Empty text succeeds without any command. Without a printer the job answers 1201, and the
        ' empty log covers both calls.
        Assert.True(Driver.Print_NoFiscalDocument(String.Empty).Result)
        Driver.Fiscal_Printer = Nothing
        Dim Answer = Driver.Print_NoFiscalDocument("Service note")

        Assert.False(Answer.Result)
        Assert.Equal(1201, Answer.ErrNumber)
        Assert.Empty(Device_Log())
    End Sub

    <Fact>
    Public Sub Copy_Of_The_Last_Document_Is_Printed_And_Shown_On_The_Status_Bar()
        Dim Driver = Open_Driver()
        Dim Status As New List(Of String)
        ' The handler records each status bar text, so the test can check that the copy job raises
        ' ev_StatusBar_Change once with its own label.
        AddHandler Driver.ev_StatusBar_Change, Sub(Text, Value, Visible) Status.Add(Text)

        Assert.True(Driver.Print_Document_Copy(FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy.Last).Result)

        Assert.Equal({"PrintDuplicateLast|"}, Device_Log())
        Assert.Equal({"Print_Document_Copy Last"}, Status)
    End Sub

    <Fact>
    Public Sub Copy_At_The_Z_Number_Prints_The_Journal_Of_The_Time_Mark_As_A_NonFiscal_Document()
        Dim Driver = Open_Driver()

        ' The job first asks GetDateTime with 2 for the time mark. It then prints the journal
        ' lines of that mark as a non-fiscal document, which is why only the last five log lines
        ' are compared.
        Assert.True(Driver.Print_Document_Copy(FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy.AtTheZNumber).Result)

        Dim Log = Device_Log()
        Assert.Equal("GetDateTime|2", Log(0))
        Assert.Equal({"BeginNonFiscal|", "PrintNormal|FISCAL RECEIPT 27   14.12.2026 21:40", "PrintNormal|BREAD 2 x 1.25          2.50 A", "PrintNormal|TOTAL                  12.50", "EndNonFiscal|1"}, Log.Skip(Log.Length - 5))
    End Sub

    <Fact>
    Public Sub Copy_At_A_Time_Prints_The_Report_Of_That_Day_Or_Answers_That_The_Journal_Has_None()
        Dim Driver = Open_Driver()

        ' A single time gives a range from that time to 23:59:59 of the same day. Date and time
        ' are joined without a separator in the DepartmentMgt arguments.
        Assert.True(Driver.Print_Document_Copy(FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy.At_Time_Interval, #12/14/2026 10:30:00 AM#).Result)
        Assert.Equal({"DepartmentMgt|2\t4\t2026-12-1410:30:00\t2026-12-1423:59:59"}, Device_Log())

        ' For a day with no document in the journal, the answer names the day in year-month-day
        ' form and no non-fiscal document is begun.
        Dim Answer = Driver.Print_Document_Copy(FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy.AtTheZNumber_Through_NonFiscal_System_Id11, #12/13/2026#)
        Assert.False(Answer.Result)
        Assert.Equal("NO_DOCUMENT_IN_THE_JOURNAL_AT: 2026-12-13", Answer.Description)
        Assert.DoesNotContain("BeginNonFiscal|", Device_Log())
    End Sub

    <Fact>
    Public Sub Inspection_Check_Affirms_A_Pending_Request_With_Its_Number()
        ' The argument makes the request query answer 7, and the driver affirms exactly that
        ' request number.
        Dim Driver = Open_Driver("InspectionRequestGet|0|0|7")

        Assert.True(Driver.Fiscal_Functions_Special(enmFiscalFunctions.FiscalInspection_Check, String.Empty).Result)

        Assert.Equal({"InspectionRequestGet|0", "InspectionRequestAffirm|7"}, Device_Log())
    End Sub

    <Fact>
    Public Sub Inspection_Check_Without_A_Request_Affirms_Nothing_And_Other_Functions_Are_Not_Supported()
        Dim Driver = Open_Driver()

        Assert.True(Driver.Fiscal_Functions_Special(enmFiscalFunctions.FiscalInspection_Check, String.Empty).Result)
        Assert.Equal({"InspectionRequestGet|0"}, Device_Log())

        ' A function number the driver does not know gives an ErrorInfo answer whose text names
        ' the module and the number. Result is not asserted here.
        Dim Answer = Driver.Fiscal_Functions_Special(99, String.Empty)
        Assert.Equal(mod_Exceptions.ExaException.enm_ExceptionTypes.ErrorInfo, Answer.ExceptionType)
        Assert.Equal("This function is not supported by the GD-FP100 module. Function: 99!", Answer.Description)
    End Sub

    <Fact>
    Public Sub Journal_Open_And_Read_Are_Not_Supported()
        Dim Driver = Open_Driver()

        ' Both journal calls fail with ErrorInfo rather than Error, marking them as unsupported
        ' instead of broken.
        For Each Answer In {Driver.Journal_Master_Open(), Driver.Journal_Master_Read()}
            Assert.False(Answer.Result)
            Assert.Equal(mod_Exceptions.ExaException.enm_ExceptionTypes.ErrorInfo, Answer.ExceptionType)
        Next
        Assert.Equal("The function Journal_Master_Read is not supported by the GD-FP100 module.", Driver.Journal_Master_Read().Description)
    End Sub

    <Fact>
    Public Sub Cash_Out_Is_Supported_From_Firmware_0_49_Under_A_Comma_Culture()
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        ' This culture uses a comma as decimal separator. The outcome shows the firmware number in
        ' the type-1 GetCmnCntr answer is still read with a point: 0.48 gives no Cash_Out support,
        ' and the default answer gives support. The Finally restores the thread's culture for
        ' later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("sr-Latn-RS")
        Try
            Assert.True(Open_Driver().Cash_Out_IsSupport)
            Assert.False(Open_Driver("GetCmnCntr|/ctyp/1|0|GD-FP100 firmware 0.48 2026-06").Cash_Out_IsSupport)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub Receipt_Report_And_Cash_Stop_At_The_Refused_Licence()
        Dim Driver = Open_Driver()
        Driver.Bill.Item_Add(New FiscalModule.Fiscal_Bill.Fiscal_Bill_Item_Values With {.Name = "Bread", .Amount = 2, .Price_WithVAT_Unit_WithoutDiscount = 1.25, .VAT_Rate = 20})
        Driver.Bill_PaymentType.Item_Add(New FiscalModule.Fiscal_Bill_PaymentType.BillPaymentType_Values With {.Name = "Cash", .MeansOfPayment_Number = 1})

        ' Every one of the four jobs answers the licence error, and the log stays empty. So in
        ' this setup the licence is checked before any receipt, report or cash command reaches the
        ' device.
        For Each Answer In {Driver.Bill_Compute(), Driver.Balance(FiscalPrinter.Driver_Common.enm_Fiscal_Balance.Z), Driver.Cash_In(0, "EUR", 10, "Float"), Driver.Cash_Out(0, "EUR", 5, "Bank")}
            Assert.False(Answer.Result)
            Assert.Equal("LICENSE_VALIDATION_ERROR", Answer.Description)
        Next
        Assert.Empty(Device_Log())
    End Sub

End Class
