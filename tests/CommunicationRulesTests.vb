''' <summary>
''' The rules of z_Communication that the jobs rest on.
''' </summary>
Public Class CommunicationRulesTests

    ''' <summary>
    ''' Code 0 maps to an empty text, and -29001 maps to a fixed device message. A code missing from
    ''' the table still gets a text, and that text carries the number, so the caller can show it.
    ''' </summary>
    <Fact>
    Public Sub Error_Text_Is_Empty_For_0_Known_For_A_Device_Code_And_Names_An_Unknown_Code()
        Dim Device As New z_Communication()

        Assert.Equal(String.Empty, Device.GetErrorString(0))
        Assert.Equal("Fiscal receipt not started", Device.GetErrorString(-29001))
        Assert.StartsWith("Unknown error with kod: 4242,", Device.GetErrorString(4242))
    End Sub

    ''' <summary>
    ''' FormatDecimalToInt scales by ten to the given power and drops the fraction toward zero
    ''' instead of rounding. For example, 12.3456 × 1000 is 12345.6, which becomes 12345, and
    ''' -1.2345 × 1000 is -1234.5, which becomes -1234.
    ''' </summary>
    <Fact>
    Public Sub Amounts_Are_Sent_In_Thousandths_Truncated()
        Dim Device As New z_Communication()

        Assert.Equal(12345, Device.FormatDecimalToInt(12.3456D, 3))
        Assert.Equal(-1234, Device.FormatDecimalToInt(-1.2345D, 3))
    End Sub

    <Fact>
    Public Sub End_Of_Day_Takes_Only_Day_Or_Week()
        Dim Device = Open_Device()

        Assert.Equal(-29001, Device.EndOfDay("1"))
        Assert.Empty(Device_Log())
        Assert.Equal(0, Device.EndOfDay("D"))
        Assert.Equal({"EndOfDayReset|"}, Device_Log())
    End Sub

    ''' <summary>
    ''' The argument makes the FMInfo query with argument 1 answer STATE 8. Skip(1) passes over the
    ''' connect line, so the check covers the three commands that follow it: the state query, then
    ''' AbortCommand, then DailyBalanceEnd with control number 0.
    ''' </summary>
    <Fact>
    Public Sub Open_Aborts_The_Pending_Command_In_State_8()
        Dim Driver = New_Driver("FMInfo|1|0|STATE\t8")

        Assert.True(Driver.Communication_Open().Result)

        Assert.Equal({"FMInfo|1", "AbortCommand|", "DailyBalanceEnd|/ControlNm/0"}, Device_Log().Skip(1).Take(3))
    End Sub

    ''' <summary>
    ''' "Card" resolves to its registered number 2, and an unregistered name such as "Voucher" falls
    ''' back to 20. When FMInfo for PAYMENT answers 0, even "Card" resolves to 0.
    ''' </summary>
    <Fact>
    Public Sub Payment_Number_Is_The_Registered_Name_Else_20_And_0_Without_Registration()
        Dim Device = Open_Device()
        Assert.Equal(2, Device.GetPaymentNum("Card"))
        Assert.Equal(20, Device.GetPaymentNum("Voucher"))

        Device = Open_Device("FMInfo|/ftyp/PAYMENT|0|PAYMENT\t0")
        Assert.Equal(0, Device.GetPaymentNum("Card"))
    End Sub

    ''' <summary>
    ''' With the default answers no balance is required. Replacing only the type-230 GetDateTime
    ''' answer makes it required. When DAYOPENED answers 0, the driver leaves dayOpened False and
    ''' reports not required. The single-line log shows it stops after the DAYOPENED query and never
    ''' asks for the time.
    ''' </summary>
    <Fact>
    Public Sub Daily_Balance_Is_Required_Only_After_A_Later_Z_Of_An_Open_Day()
        Dim Required As Boolean

        Assert.Equal(0, Open_Device().GetDailyBalanceRequired(Required))
        Assert.False(Required)

        Assert.Equal(0, Open_Device("GetDateTime|/type/230|0|230\t15122026080000").GetDailyBalanceRequired(Required))
        Assert.True(Required)

        Dim Device = Open_Device("FMInfo|/ftyp/DAYOPENED|0|DAYOPENED\t0", "GetDateTime|/type/230|0|230\t15122026080000")
        Assert.Equal(0, Device.GetDailyBalanceRequired(Required))
        Assert.False(Required)
        Assert.False(Device.dayOpened)
        Assert.Equal({"FMInfo|/ftyp/DAYOPENED"}, Device_Log())
    End Sub

    ''' <summary>
    ''' The folder is a fresh GUID under the temp path, so no earlier files interfere, and the
    ''' Finally deletes it even when an assertion fails.
    ''' </summary>
    <Fact>
    Public Sub Journal_Is_Saved_A_File_A_Day_Without_Overwriting_One_Or_Answers_A_Failed_Write()
        Dim Device = Open_Device()
        Dim Folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Try
            Assert.Equal(0, Device.GetCompletJournal(1, Folder))
            ' Saving the same day again does not overwrite the first file: the second file gets
            ' "(1)" before its extension, which gives the two names asserted next.
            Assert.Equal(0, Device.GetCompletJournal(1, Folder))

            Assert.Equal({"BDT 20261214_003(1).txt", "BDT 20261214_003.txt"}, Directory.GetFiles(Folder).Select(Function(File) Path.GetFileName(File)).OrderBy(Function(Name) Name))
            Assert.Equal({"BIN 0001 RECEIPT 27", "BIN 0002 TOTAL 12.50", "BIN 0003 Z REPORT 14"}, File.ReadAllLines(Path.Combine(Folder, "BDT 20261214_003.txt")))

            ' This path puts an existing file where a folder is expected, so the write cannot
            ' succeed, and the call answers -1 instead of throwing.
            Assert.Equal(-1, Device.GetCompletJournal(1, Path.Combine(Folder, "BDT 20261214_003.txt", "journal")))
        Finally
            Directory.Delete(Folder, True)
        End Try
    End Sub

End Class
