''' <summary>
''' Tests Form1 with xUnit by running it in its own message loop through Application.Run, acting
''' from its Shown event, then checking the log text, the status bar and the files the conversions
''' write. Most tests go through ClickWithDialogs, where a timer keeps ticking while the button's
''' handler waits in a modal file dialog, and each tick hands AnswerDialog the shared queue of paths
''' to type in. Input files are written to a fresh temporary folder from NewFolder. The expected
''' output pins column positions, quoting and which input field feeds each column. One test instead
''' starts the built executable under mono as a separate process.
''' </summary>
Public Class Form1Tests

    ''' <summary>
    ''' Shows a new Form1, clicks the named button and answers each file dialog that it opens with the
    ''' next path; returns the form's log once the click has been handled.
    ''' </summary>
    Private Shared Function ClickWithDialogs(buttonName As String, ParamArray paths As String()) As String
        Dim form As New Strato2Acumulus.Form1
        Dim pending As New Queue(Of String)(paths)
        Dim log As String = Nothing
        ' A Tick only runs while a message loop is pumping, which the modal dialog's own loop does
        ' during PerformClick, so answers arrive while the click is still blocked.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub() AnswerDialog(form, pending)
        AddHandler form.Shown, Sub()
                                   timer.Start()
                                   ' PerformClick runs the handler synchronously, so the timer is
                                   ' stopped and the log read only after every dialog it opened
                                   ' has closed.
                                   CType(form.Controls(buttonName), Button).PerformClick()
                                   timer.Stop()
                                   log = form.Controls("TextBox1").Text
                                   form.Close()
                               End Sub
        ' Blocks until form.Close in the Shown handler ends the message loop.
        Application.Run(form)
        ' Fails if the click opened fewer dialogs than paths were given.
        Assert.Empty(pending)
        Return log
    End Function

    Private Shared Sub AnswerDialog(form As Form, pending As Queue(Of String))
        ' The dialog is taken to be any open form other than the main one, so this works only
        ' where the file dialog is a managed Form listed in Application.OpenForms; with none open
        ' or no path left, the tick does nothing and a later tick tries again.
        Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot form)
        If dialog Is Nothing OrElse pending.Count = 0 Then Return
        Dim controls = dialog.Controls.Cast(Of Control)
        ' The exact-type check skips ComboBox subclasses, so only a plain editable combo box is
        ' taken as the file-name field; First throws if the dialog has none.
        Dim fileName = controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
        fileName.Text = pending.Dequeue()
        ' The path was dequeued before this click, so the next dialog's tick sees the next path.
        controls.OfType(Of Button).First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
    End Sub

    Private Shared Function NewFolder() As String
        ' A GUID subfolder under the temp path keeps each test's files apart; folders are not
        ' removed afterwards.
        Dim folder = Path.Combine(Path.GetTempPath(), "Strato2Acumulus.Tests", Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub Start_BuiltProgramComesUpAndStaysUp()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Strato2Acumulus.exe")
        ' Runs the executable beside the test assembly through mono, quoted for spaces in the
        ' path, with stderr redirected so a crash can be reported.
        Dim info As New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False, .RedirectStandardError = True}
        Using program = Process.Start(info)
            ' Success means the process did not exit within 8000 ms; a program still running is
            ' killed so it does not outlive the test.
            Dim ended = program.WaitForExit(8000)
            If Not ended Then program.Kill()
            Assert.False(ended, "The program ended: " & program.StandardError.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub Start_StatusBarShowsTheVersion()
        Dim form As New Strato2Acumulus.Form1
        Dim status As String = Nothing
        AddHandler form.Shown, Sub()
                                   ' The pattern wants four dot-separated numbers, e.g. Version:
                                   ' 1.2.0.0.
                                   status = CType(form.Controls("StatusStrip1"), StatusStrip).Items(0).Text
                                   form.Close()
                               End Sub
        Application.Run(form)
        Assert.Matches("^Version: \d+\.\d+\.\d+\.\d+$", status)
    End Sub

    <Fact>
    Public Sub Exit_ClosesTheWindow()
        Dim form As New Strato2Acumulus.Form1
        Dim closed = False
        Dim closedByClick = False
        AddHandler form.FormClosed, Sub() closed = True
        AddHandler form.Shown, Sub()
                                   CType(form.Controls("btnExit"), Button).PerformClick()
                                   ' Read right after the click, so a close that happens later
                                   ' does not count.
                                   closedByClick = closed
                                   ' Closing here still ends Application.Run, so a failing Exit
                                   ' button fails the assertion instead of hanging the test.
                                   If Not closed Then form.Close()
                               End Sub
        Application.Run(form)
        Assert.True(closedByClick)
    End Sub

    Private Shared Function CustomerLine(values As Dictionary(Of Integer, String)) As String
        ' Gives 56 quoted fields, indexes 0 to 55, joined by semicolons, each empty unless given;
        ' e.g. {1, "P1"} gives an empty first field, then "P1", then 54 empty ones.
        Return String.Join(";", Enumerable.Range(0, 56).Select(Function(i) """" & If(values.ContainsKey(i), values(i), "") & """"))
    End Function

    <Fact>
    Public Sub Klanten_ConvertsEachCustomerUnderTheHeader()
        Dim folder = NewFolder()
        Dim input = Path.Combine(folder, "Klanten.csv")
        Dim output = Path.Combine(folder, "AcumulusKlanten.csv")
        File.WriteAllLines(input, {
            String.Join(";", Enumerable.Range(0, 56).Select(Function(i) """Feld" & i & """")),
            CustomerLine(New Dictionary(Of Integer, String) From {{1, "P1"}, {2, "Hosting"}, {25, "NL"}, {26, "Acme BV"}, {14, "Not"}, {16, "Used"}}),
            CustomerLine(New Dictionary(Of Integer, String) From {{1, "P2"}, {2, "Klant-Hosting"}, {12, "Jan van Dijk"}, {13, "Herr"}, {22, "030 1234"}, {23, "10115"}, {24, "Berlin"}, {25, "DE"}, {14, "Jan"}, {15, "van"}, {16, "Dijk"}, {17, "Dijk GmbH"}}),
            CustomerLine(New Dictionary(Of Integer, String) From {{1, "P3"}, {2, "Webspace"}, {24, "Brussel"}, {25, "BE"}, {14, "Piet"}, {16, "Jansen"}})})

        Dim log = ClickWithDialogs("ButtonKlanten", input, output)

        Assert.Contains("Output file " & output & " created", log)
        ' Lines are split on LF with empty entries dropped, so a trailing newline adds no line;
        ' four means the header plus one record per input customer.
        Dim lines = File.ReadAllText(output).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(4, lines.Length)
        Assert.All(lines, Sub(l) Assert.Equal(29, l.Split(";"c).Length))
        Dim header = lines(0).Split(";"c)
        Dim record = lines(2).Split(";"c)
        Assert.Equal("""Kenmerk""", header(21))
        ' Column 21 takes input field 2, and column 20 stays empty.
        Assert.Equal("""Klant-Hosting""", record(21))
        Assert.Equal("""""", record(20))
        ' The first three columns hold the full name from field 12, an empty column and the
        ' company from field 17.
        Assert.Equal("""Jan van Dijk"";"""";""Dijk GmbH""", String.Join(";", record.Take(3)))
        Assert.Equal("""21.00""", record(18))
        ' Columns 3, 6, 7 and 8 come from fields 13, 23, 24 and 25, and column 16 repeats the
        ' country.
        Assert.Equal({"""Herr""", """10115""", """Berlin""", """DE""", """DE"""}, {record(3), record(6), record(7), record(8), record(16)})
        ' In the first record the company in field 26 is used as the name over fields 14 and 16;
        ' in the third, with neither 12 nor 26 set, fields 14 and 16 are joined by a space; column
        ' 18 is 21.00 for NL and DE but 0 for BE.
        Assert.Equal({"""Acme BV""", """21.00"""}, {lines(1).Split(";"c)(0), lines(1).Split(";"c)(18)})
        Assert.Equal({"""Piet Jansen""", """0"""}, {lines(3).Split(";"c)(0), lines(3).Split(";"c)(18)})
    End Sub

    <Fact>
    Public Sub Klanten_LineWithTooFewFieldsIsLoggedAndTheProgramGoesOn()
        Dim folder = NewFolder()
        Dim input = Path.Combine(folder, "Klanten.csv")
        ' The data line has only 3 fields against the 56 of a full line.
        File.WriteAllLines(input, {"""Kundennummer""", """1"";""P1"";""Hosting"""})

        ' ClickWithDialogs still asserts that both paths were used, so the save dialog must be
        ' shown as well as the open dialog.
        Dim log = ClickWithDialogs("ButtonKlanten", input, Path.Combine(folder, "AcumulusKlanten.csv"))

        Assert.StartsWith("Exception:", log)
        Assert.DoesNotContain("created", log)
    End Sub

    Private Const InvoiceHeader As String = "datum;debiteur_naam1;debiteur_naam2;debiteur_adres1;debiteur_adres2;debiteur_postcode;debiteur_plaats;debiteur_email;gebruik_bestaande_debiteur;factuurID;factuurnummer;product_omschrijving;product_prijs_per_eenheid_ex_btw;product_btw_tarief;product_aantal;product_subtotaal_ex_btw;product_subtotaal_in_btw;factuur_typenummer;debiteur_land;btw_nummer;ICP soort"

    <Fact>
    Public Sub Facturen_SplitsOrdersIntoBankNotPaidAndPayPalFiles()
        Dim folder = NewFolder()
        Dim input = Path.Combine(folder, "Bestellingen.xml")
        Dim bank = Path.Combine(folder, "Bank.csv")
        Dim notPaid = Path.Combine(folder, "NietBetaald.csv")
        Dim payPal = Path.Combine(folder, "PayPal.csv")
        ' Four orders: 1001 paid by PayPal with a company and VAT ID, 1002 paid by bank transfer,
        ' 1003 with InvoicedOn but no PaidOn or payment, and 1004 with no invoice at all.
        File.WriteAllText(input,
            "<Orders>" &
            "<Order><OrderNumber>1001</OrderNumber><PaidOn>2026-03-01T10:00:00</PaidOn>" &
            "<Addresses><BillingAddress><Company>Acme BV</Company><FirstName>Jan</FirstName><LastName>Dijk</LastName><Street>Kade 1</Street><Zipcode>1000 AA</Zipcode><City>Amsterdam</City><EMail>jan@example.org</EMail><Country>DE</Country><VATID>DE123</VATID></BillingAddress></Addresses>" &
            "<OrderDocuments><Invoices><Invoice><InvoiceNumber>F1</InvoiceNumber></Invoice></Invoices></OrderDocuments>" &
            "<TotalBeforeTax>10.00</TotalBeforeTax><GrandTotal>10.00</GrandTotal><TotalTax>0.00</TotalTax><TaxArea>EU</TaxArea>" &
            "<LineItems><LineItem><TaxRate>0.00</TaxRate></LineItem><LineItemPayment><Id>PayPal Websitebetalingen Express</Id></LineItemPayment></LineItems></Order>" &
            "<Order><OrderNumber>1002</OrderNumber><PaidOn>2026-03-02T11:00:00</PaidOn>" &
            "<Addresses><BillingAddress><FirstName>Piet</FirstName><LastName>Jansen</LastName><Street>Dorp 2</Street><Zipcode>2000 BB</Zipcode><City>Haarlem</City><EMail>piet@example.org</EMail><Country>NL</Country></BillingAddress></Addresses>" &
            "<OrderDocuments><Invoices><Invoice><InvoiceNumber>F2</InvoiceNumber></Invoice></Invoices></OrderDocuments>" &
            "<TotalBeforeTax>10.00</TotalBeforeTax><GrandTotal>12.10</GrandTotal><TotalTax>2.10</TotalTax><TaxArea>Duitsland</TaxArea>" &
            "<LineItems><LineItem><TaxRate>19</TaxRate></LineItem><LineItemPayment><Id>Overboeking</Id></LineItemPayment></LineItems></Order>" &
            "<Order><OrderNumber>1003</OrderNumber><InvoicedOn>2026-03-03T12:00:00</InvoicedOn>" &
            "<Addresses><BillingAddress><LastName>Smith</LastName><Country>US</Country></BillingAddress></Addresses>" &
            "<OrderDocuments><Invoices><Invoice><InvoiceNumber>F3</InvoiceNumber></Invoice></Invoices></OrderDocuments>" &
            "<GrandTotal>5.00</GrandTotal><TaxArea>Buiten EU</TaxArea></Order>" &
            "<Order><OrderNumber>1004</OrderNumber></Order>" &
            "</Orders>")

        ' One open dialog, then three save dialogs answered in the order bank, not paid, PayPal.
        Dim log = ClickWithDialogs("ButtonFacturen", input, bank, notPaid, payPal)

        ' Dates keep only the day part; without a company, naam1 is first and last name, and the
        ' row expects rate 21 and type 1 though the line item's TaxRate is 19.
        Assert.Equal({InvoiceHeader, "2026-03-02;Piet Jansen;;Dorp 2;;2000 BB;Haarlem;piet@example.org;1;F2;F2;Strato order:1002;10.00;21;1;10.00;12.10;1;NL;;Product"}, File.ReadAllLines(bank))
        ' Without PaidOn the date comes from InvoicedOn, missing amounts become 0, and type 4 goes
        ' with TaxArea Buiten EU.
        Assert.Equal({InvoiceHeader, "2026-03-03;Smith;;;;;;;1;F3;F3;Strato order:1003;0;0;1;0;5.00;4;US;;Product"}, File.ReadAllLines(notPaid))
        ' With a company, naam1 is the company and naam2 first and last name; VATID fills
        ' btw_nummer, and type 3 goes with TaxArea EU.
        Assert.Equal({InvoiceHeader, "2026-03-01;Acme BV;Jan Dijk;Kade 1;;1000 AA;Amsterdam;jan@example.org;1;F1;F1;Strato order:1001;10.00;0.00;1;10.00;10.00;3;DE;DE123;Product"}, File.ReadAllLines(payPal))
        Assert.Contains("Order not paid: 1003", log)
        ' Order 1004 appears in no file, only in the log.
        Assert.Contains("Order skipped, because not invoiced: 1004", log)
        Assert.Contains("Output file " & bank & " created with 1 records", log)
        Assert.Contains("Output file " & notPaid & " created with 1 records", log)
        Assert.Contains("Output file " & payPal & " created with 1 records", log)
    End Sub

End Class
