Imports Exa.Basic.Exceptions
Imports Exa.OBERON.ApplicationEnvironment.OBERON.OBERONInterfaceInfo
Imports Exa.OBERON.Devices
Imports Exa.OBERON.Devices.FiscalModule
Imports Exa.OBERON.Devices.FiscalModule.Driver_FiscalModule_UniversalInterface

''' <summary>
''' The start: a short console host that does the point-of-sale host's part. It loads the driver,
''' sets the port, cashier and journal folder, opens the connection, runs the one job named on the
''' command line, prints its answer and closes the driver again.
''' </summary>
Module Program

    ''' <summary>
    ''' WithEvents lets Driver_StatusBar_Change receive the driver's ev_StatusBar_Change. Main, Run
    ''' and the helpers all share this field, so Main must set it before Run is called.
    ''' </summary>
    Private WithEvents Driver As IOBERONFiscalUniversalInterface

    ''' <summary>
    ''' Printed when no command is left after the options are taken out, and again for an unknown
    ''' command.
    ''' </summary>
    Private Const Usage As String = "usage: Example [--port N] [--cashier NAME] COMMAND" & vbNewLine &
        "  info | open | display ROW1 ROW2 | drawer | print TEXT (\n breaks a line)" & vbNewLine &
        "  copy last|interval|znumber|id11 [yyyy-MM-dd HH:mm] | read TYPE | write TYPE [TEXT] | paymenttypes" & vbNewLine &
        "  inspection | journal | cashoutsupport | receipt ITEM... (ITEM = name:quantity:price:vat[:discount])" & vbNewLine &
        "  report TYPE | cashin AMOUNT [TEXT] | cashout AMOUNT [TEXT]"

    ''' <summary>
    ''' Returns 2 when no command is given. It returns 0 when the job succeeds or answers with
    ''' Nothing, and 1 when the open or the job fails. For example, "--port 3 info" leaves Words =
    ''' {"info"} and returns 0 after a successful open.
    ''' </summary>
    Function Main(ByVal Arguments() As String) As Integer
        Dim Words As New List(Of String)(Arguments)
        ' The options are taken out before the count check, so "--port 3" alone leaves Words empty
        ' and prints the usage text.
        Dim Port As String = Take_Option(Words, "--port", "1")
        Dim Cashier As String = Take_Option(Words, "--cashier", "Cashier 1")
        If Words.Count = 0 Then
            Console.WriteLine(Usage)
            Return 2
        End If

        ' A host loads the plug-in's assembly and creates the class that implements its interface.
        Dim Driver_Assembly = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GarbeTiaGalteDorFiscalUniversalD.dll"))
        Driver = CType(Activator.CreateInstance(Driver_Assembly.GetTypes().First(Function(T) GetType(IOBERONFiscalUniversalInterface).IsAssignableFrom(T))), IOBERONFiscalUniversalInterface)
        ' CInt throws on a non-numeric --port value, so that case fails before any connection is
        ' tried.
        Driver.Communication.Port_Number = CInt(Port)
        Driver.Communication.Port_Speed = 115200
        Driver.Name_Cashier = Cashier
        Driver.Journal_Path_OBERON_Data_System_Fiscal = Path.Combine(Environment.CurrentDirectory, "journal")

        ' No job runs unless this open succeeds. Answer starts as the open's answer, so a failed
        ' open makes Main return 1.
        Dim Opened As mod_Exceptions.ExaException = Driver.Communication_Open()
        Show("Communication_Open", Opened)
        Dim Answer As mod_Exceptions.ExaException = Opened
        If Opened.Result Then
            Answer = Run(Words)
            ' Nothing from Run means the job printed its own output, so no result line is shown
            ' for it.
            If Answer IsNot Nothing Then Show(Words(0), Answer)
            Show("Communication_Close", Driver.Communication_Close())
        End If
        ' The driver is disposed whether or not the open succeeded.
        CType(Driver, IDisposable).Dispose()
        Return If(Answer Is Nothing OrElse Answer.Result, 0, 1)
    End Function

    ''' <summary>Runs one job; Nothing for a job that answers with no ExaException.</summary>
    Private Function Run(ByVal Words As List(Of String)) As mod_Exceptions.ExaException
        ' Word gives an empty string for a missing argument, so optional arguments such as
        ' display's second row or cashin's text need no count checks.
        Dim Word = Function(Index As Integer) If(Words.Count > Index, Words(Index), String.Empty)
        ' Words(0) always exists here, because Main returns before Run when Words is empty.
        Select Case Words(0)
            Case "info"
                Dim Info = CType(Driver, IOBERONInterface)
                Console.WriteLine("{0} (type {1}, {2:yyyy-MM-dd}), model {3}, device {4}", Info.OBERONInterface_Name, Info.OBERONInterface_Type, Info.OBERONInterface_VersionDate, Driver.Fiscal_Module_Model, Driver.Fiscal_Module_Name)
                Console.WriteLine(Info.OBERONInterface_Description)
                Return Nothing
            ' Main has already opened the connection and will close it, so this job only tests the
            ' connection.
            Case "open"
                Return Nothing
            Case "display"
                Return Driver.Display_ShowText(Word(1), Word(2))
            Case "drawer"
                Return Driver.CashDrawer_Open(False)
            Case "print"
                Return Driver.Print_NoFiscalDocument(Word(1).Replace("\n", vbNewLine))
            Case "copy"
                ' The word's position in this list picks the entry at the same position in
                ' Copy_Types. For example, "znumber" gives 2, which selects AtTheZNumber. An
                ' unknown word gives -1, which is passed on as enum value -1.
                Dim Copy = {"last", "interval", "znumber", "id11"}.ToList.IndexOf(Word(1))
                Dim Copy_Types = {FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy.Last, FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy.At_Time_Interval, FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy.AtTheZNumber, FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy.AtTheZNumber_Through_NonFiscal_System_Id11}
                ' With no date argument the current time is used. Otherwise Word(2) is parsed with
                ' the invariant culture.
                Return Driver.Print_Document_Copy(If(Copy < 0, CType(-1, FiscalPrinter.Driver_Common.enm_Fiskal_Document_Copy), Copy_Types(Copy)), If(Word(2) = "", Date.Now, Date.Parse(Word(2), Globalization.CultureInfo.InvariantCulture)))
            Case "read"
                ' Show_Fiscal_Data prints whatever Fiscal_Data holds after the read, whatever the
                ' read's result.
                Dim Answer = Driver.Fiscal_Data_Read(Parse(Of enm_Fiscal_Data_Read)(Word(1)))
                Show_Fiscal_Data()
                Return Answer
            Case "write"
                ' The host's part: the header's user lines it would take from its settings.
                If Word(2) <> "" Then Driver.Fiscal_Data.Text_Header.Header_UserSection = Word(2).Replace("\n", vbNewLine)
                Return Driver.Fiscal_Data_Write(Parse(Of enm_Fiscal_Data_Write)(Word(1)))
            Case "paymenttypes"
                ' Writes the payment types Bill_PaymentType holds at this moment.
                Return Driver.Fiscal_Data_Write_PaymentType(Driver.Bill_PaymentType)
            Case "inspection"
                Return Driver.Fiscal_Functions_Special(enmFiscalFunctions.FiscalInspection_Check, String.Empty)
            Case "journal"
                Show("Journal_Master_Open", Driver.Journal_Master_Open())
                Return Driver.Journal_Master_Read()
            Case "cashoutsupport"
                Console.WriteLine("Cash_Out_IsSupport: {0}", Driver.Cash_Out_IsSupport)
                Return Nothing
            Case "receipt"
                ' An item such as "Bread:2:1.50:20" adds quantity 2 at 1.50 with VAT rate 20 and
                ' discount 0. An item with fewer than four fields makes Fields(n) throw.
                For Each Item In Words.Skip(1)
                    Dim Fields = Item.Split(":"c)
                    Driver.Bill.Item_Add(New Fiscal_Bill.Fiscal_Bill_Item_Values With {.Name = Fields(0), .Amount = Number(Fields(1)), .Price_WithVAT_Unit_WithoutDiscount = Number(Fields(2)), .VAT_Rate = Number(Fields(3)), .Discount = If(Fields.Length > 4, Number(Fields(4)), 0)})
                Next
                ' One cash payment, with means-of-payment number 1, is added so that Bill_Compute
                ' has both Bill and Bill_PaymentType filled.
                Driver.Bill_PaymentType.Item_Add(New Fiscal_Bill_PaymentType.BillPaymentType_Values With {.Name = "Cash", .MeansOfPayment_Number = 1})
                Return Driver.Bill_Compute()
            Case "report"
                ' Both dates are today, so the report covers only the current day.
                Return Driver.Balance(Parse(Of FiscalPrinter.Driver_Common.enm_Fiscal_Balance)(Word(1)), Date.Today, Date.Today)
            Case "cashin"
                ' The first two arguments are fixed at 0 and an empty string. Word(1) is the
                ' amount and Word(2) an optional text.
                Return Driver.Cash_In(0, String.Empty, Number(Word(1)), Word(2))
            Case "cashout"
                Return Driver.Cash_Out(0, String.Empty, Number(Word(1)), Word(2))
            Case Else
                Console.WriteLine(Usage)
                Return mod_Exceptions.Get("UNKNOWN_COMMAND: " & Words(0), 2)
        End Select
    End Function

    ''' <summary>
    ''' Only the text is shown; Value and Visible are not used.
    ''' </summary>
    Private Sub Driver_StatusBar_Change(ByVal Text As String, ByVal Value As Integer, ByVal Visible As Boolean) Handles Driver.ev_StatusBar_Change
        Console.WriteLine("status bar: {0}", Text)
    End Sub

    Private Sub Show(ByVal Job As String, ByVal Answer As mod_Exceptions.ExaException)
        Console.WriteLine("{0}: Result={1} ErrNumber={2} IsWarning={3} Description={4}", Job, Answer.Result, Answer.ErrNumber, Answer.IsWarning, Answer.GetFullDescription())
    End Sub

    Private Sub Show_Fiscal_Data()
        Dim Data = Driver.Fiscal_Data
        ' Only properties of primitive or String type are listed. Text_Header and VAT_Rates are
        ' printed separately below.
        For Each Value_Property In GetType(Fiscal_Data).GetProperties().Where(Function(P) P.PropertyType.IsPrimitive OrElse P.PropertyType Is GetType(String))
            Console.WriteLine("  {0} = {1}", Value_Property.Name, Value_Property.GetValue(Data))
        Next
        Console.WriteLine("  Text_Header.Header_UserSection = {0}", Data.Text_Header.Header_UserSection)
        ' The loop starts at 1 because entry N of VAT_Rates is VAT id N and entry 0 is unused.
        For Id = 1 To Data.VAT_Rates.Count - 1
            Console.WriteLine("  VAT id {0} = {1} % {2}", Id, Data.VAT_Rates(Id).Rate, Data.VAT_Rates(Id).Flags)
        Next
    End Sub

    ''' <summary>The enum value of that name; an unknown name is handed on as -1 for the driver to answer.</summary>
    Private Function Parse(Of T As Structure)(ByVal Name As String) As T
        Dim Value As T = Nothing
        ' The two-argument TryParse is case-sensitive and also accepts a numeric string. For
        ' example, "3" gives value 3.
        If [Enum].TryParse(Name, Value) Then Return Value
        Return CType(CObj(-1), T)
    End Function

    Private Function Number(ByVal Text As String) As Double
        ' The invariant culture needs '.' as the decimal point, so "1.5" parses and "1,5" does
        ' not. Text that is not a number throws.
        Return Double.Parse(Text, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function Take_Option(ByVal Words As List(Of String), ByVal Name As String, ByVal Default_Value As String) As String
        ' Only the first occurrence counts. A flag given as the last word has no value, so the
        ' default is returned and the flag stays in Words, where it may be taken as the command.
        Dim Index = Words.IndexOf(Name)
        If Index < 0 OrElse Index + 1 >= Words.Count Then Return Default_Value
        Dim Value = Words(Index + 1)
        ' The flag and its value are removed together, so Words(0) ends up as the command.
        Words.RemoveRange(Index, 2)
        Return Value
    End Function

End Module
