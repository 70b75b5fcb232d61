' Converts two exported data files into semicolon-separated CSV files for an accounting import,
' one button per conversion. The customers button reads a semicolon CSV line by line, strips every
' double quote, and maps fixed field positions onto a 29-column quoted record under a fixed
' header. The invoices button parses a whole XML document of orders, builds one 21-field record
' per Order element, and routes it by payment state and payment method into one of three writers
' chosen through save dialogs. The stream fields are form-level, but each handler opens and closes
' its own streams, and all progress and error text is appended to TextBox1.
Imports System.IO
Imports System.Xml

Public Class Form1
    ''' <summary>
    ''' Reader for the customer CSV, used only by the customers handler, which opens it and closes
    ''' it on both the success and the failure path.
    ''' </summary>
    Dim StratoFile As StreamReader
    ''' <summary>
    ''' Writer for the converted customer file; FileMode.Create truncates an existing file of the
    ''' chosen name before the header is written.
    ''' </summary>
    Dim AcumulusFile As StreamWriter
    ''' <summary>
    ''' Writer for paid orders whose payment Id is not the PayPal text; this writer and the next two
    ''' are opened one per confirmed save dialog in the invoices handler.
    ''' </summary>
    Dim AcumulusFileBank As StreamWriter
    Dim AcumulusFileBankNP As StreamWriter
    ''' <summary>
    ''' Writer for paid orders whose payment Id equals the PayPal text exactly.
    ''' </summary>
    Dim AcumulusFilePayPal As StreamWriter

    ''' <summary>
    ''' Shows the four-part assembly version (Major.Minor.Build.Revision) in the status strip when
    ''' the form first loads.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ToolStripStatusLabel1.Text = "Version: " & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString

    End Sub

    ''' <summary>
    ''' Runs two dialogs, one to open and one to save, and then converts the input in a single pass.
    ''' Cancelling either dialog ends the handler with nothing opened or written.
    ''' </summary>
    Private Sub ButtonKlanten_Click(sender As Object, e As EventArgs) Handles ButtonKlanten.Click
        Dim opfd As New OpenFileDialog
        Dim sfd As New SaveFileDialog
        Dim StratoFileName As String
        Dim AcFileName As String
        Dim strOutRec As String
        ' The Split in the loop replaces this array with one sized to the fields on each line, so
        ' the 91 slots are no bound. Every line needs at least 44 fields, because index 43 is
        ' read; a shorter line throws and ends the run through the Catch.
        Dim stratoARec(90) As String

        opfd.Title = "Open input file: Strato klanten csv"
        opfd.FileName = "Klanten.csv"
        opfd.Filter = "Text files (*.csv)|*.csv|All files (*.*)|*.*"
        If opfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            StratoFileName = opfd.FileName

            ' File selected, now let's open the output file
            sfd.Title = "Open output file: Acumulus klanten csv"
            sfd.FileName = "AcumulusKlanten.csv"
            sfd.Filter = "Text files (*.csv)|*.csv|All files (*.*)|*.*"
            If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                AcFileName = sfd.FileName
                ' One Try covers opening, reading and writing, so a failure on any line stops the
                ' whole conversion. Lines already written reach the file when the Catch closes the
                ' writer.
                Try
                    ' Create new StreamReader instance using the selected Strato file.
                    StratoFile = New StreamReader(StratoFileName)

                    ' Skip the first line of the Strato file
                    StratoFile.ReadLine()

                    ' Create new StreamWriters instance.
                    ' FileMode.Create overwrites an existing file of the same name.
                    AcumulusFile = New StreamWriter(New FileStream(AcFileName, FileMode.Create))

                    ' First write the Acumulus header
                    AcumulusFile.Write("""(Bedrijfs)Naam1"";" & _
                                        """(Bedrijfs)Naam2"";" & _
                                        """Contactpersoon"";" & _
                                        """Aanhef"";" & _
                                        """Adres1"";" & _
                                        """Adres2"";" & _
                                        """Postcode"";" & _
                                        """Plaats"";" & _
                                        """Land"";" & _
                                        """Telefoon"";" & _
                                        """Fax"";" & _
                                        """Email-adres"";" & _
                                        """Website"";" & _
                                        """Rekening"";" & _
                                        """IBAN"";" & _
                                        """SWIFT BIC"";" & _
                                        """Landcode"";" & _
                                        """BTW-nummer"";" & _
                                        """BTW percentage"";" & _
                                        """Type nr"";" & _
                                        """Relatie Type"";" & _
                                        """Kenmerk"";" & _
                                        """Actief"";" & _
                                        """Eigen referentie"";" & _
                                        """Incasso type"";" & _
                                        """Mandaat nr"";" & _
                                         """Mandaat_datum"";" & _
                                        """relatie ID"";" & _
                                        """Factuursjabloon""" & vbLf)

                    ' Each remaining input line produces exactly one output line. Nothing is
                    ' filtered, so an empty line still reaches Split and then fails on the index
                    ' reads.
                    While Not StratoFile.EndOfStream
                        ' Quotes are removed before splitting, so no field can contain a double
                        ' quote. A quoted value that itself holds a semicolon is split in two,
                        ' which shifts every later position by one; for example "A;B";"C" becomes
                        ' A;B;C and yields three fields, not two.
                        stratoARec = Split(StratoFile.ReadLine.Replace("""", ""), ";") ' Converteer naar array, verwijder quotes

                        'stratoARec(#) : element 'm' in de array => regel uit het oorspronkelijke klantenbestand van Strato
                        '0 Kundennummer
                        '1 PaCS-Nummer
                        '2 Produktcode
                        '3 Produkt
                        '4 Kundenabteilung
                        '5 Erreichbarkeit
                        '6 Verfügbarkeit
                        '7 Produkt-Version
                        '8 Portnummer
                        '9 Produktstatus
                        '10 Vertragsbeginn
                        '11 Vertragsende
                        '12 Ansprechpartner
                        '13 Anrede
                        '14 Vorname Ansprechpartner
                        '15 Name-Zusatz Ansprechpartner
                        '16 Name Ansprechpartner
                        '17 Firma
                        '18 Abteilung
                        '19 Adresszeile
                        '20 Haus-Nr.
                        '21 Emailadresse
                        '22 Telefonnummer
                        '23 PLZ
                        '24 Ort
                        '25 Land
                        '26 Ansprechpartner Name
                        '27 Organisation ID
                        '28 Rechnungs-Email
                        '29 Vorname Ansprechpartner
                        '30 Name-Zusatz Ansprechpartner
                        '31 Name Ansprechpartner
                        '32 Firma
                        '33 Abteilung
                        '34 Adresszeile
                        '35 Haus-Nr.
                        '36 Emailadresse
                        '37 Telefonnummer Ansprechpartner
                        '38 PLZ
                        '39 Ort
                        '40 Land
                        '41 LAND DER NIEDERLASSUNG UND / ODER GRÜNDUNG DES UNTERNEHMENS
                        '42 USt-IdNr.
                        '43 Land des Ansprechpartners
                        '44 Bestellnummer
                        '45 Produkt
                        '46 Produkt-Beschreibung
                        '47 Seriennummer
                        '48 Unsere Referenz
                        '49 Ihre Referenz
                        '50 Produkt 2
                        '51 Produkt-Beschreibung
                        '52 Bestellnummer
                        '53 Produkt 3
                        '54 Produkt-Beschreibung
                        '55 Bestellnummer

                        ' Vul de Acumulus set

                        If stratoARec(26) <> "" Then  ' een naam op de factuur is voorhanden
                            ' If position 26 is filled it is used as the whole first name column.
                            ' Wrapping it in quotes is balanced because the quotes were stripped
                            ' on read, and it cannot contain a semicolon because the line was
                            ' split on that character.
                            strOutRec = """" & stratoARec(26) & """" & ";"
                        Else    'Maak er een naam van
                            ' Builds the name from positions 14, 15 and 16 joined by single
                            ' spaces, for example Jan / van / Dijk gives "Jan van Dijk", and Jan /
                            ' empty / Dijk gives "Jan Dijk". If all three are empty the column
                            ' holds a single space.
                            strOutRec = """" & stratoARec(14) & " " 'Persoonsnaam
                            If stratoARec(15) <> "" Then            ', inclusief toevoegsel
                                strOutRec = strOutRec & stratoARec(15) & " "
                            End If
                            strOutRec = strOutRec & stratoARec(16) & """" & ";"
                        End If

                        ' The second name column is always written as an empty quoted value.
                        strOutRec = strOutRec & """" & "" & """" & ";"                     '"Naam2";

                        ' From here on each append fills the next header column in order
                        ' (Contactpersoon, Aanhef, Adres1 and so on). Inserting or removing an
                        ' append shifts every later value under the wrong header.
                        strOutRec = strOutRec & """" & stratoARec(17) & """" & ";"        '"Naam3"; "Firma"
                        strOutRec = strOutRec & """" & stratoARec(13) & """" & ";"        '"Aanhef";" Anrede
                        strOutRec = strOutRec & """" & stratoARec(19) & """" & ";"        '"Adres1"; "PostAdresZei"
                        strOutRec = strOutRec & """" & stratoARec(20) & """" & ";"        '"Adres2"; "PostAdresNr"
                        strOutRec = strOutRec & """" & stratoARec(23) & """" & ";"        '"Postcode"; "PLZ"
                        strOutRec = strOutRec & """" & stratoARec(24) & """" & ";"        '"Plaats"; "Ort"

                        ' Position 25 is written here as Land and again further on as Landcode.
                        ' The same value also decides the VAT percentage below.
                        strOutRec = strOutRec & """" & stratoARec(25) & """" & ";"        '"land"

                        strOutRec = strOutRec & """" & stratoARec(31) & """" & ";"        '"Telefoon"; "Telefon"
                        strOutRec = strOutRec & """" & stratoARec(35) & """" & ";"        '"Fax"; "Mobil"
                        strOutRec = strOutRec & """" & stratoARec(36) & """" & ";"        '"E-mail"; "ENetpost"
                        strOutRec = strOutRec & """" & stratoARec(40) & """" & ";"        '"Website"; 
                        ' Rekening is always empty. The next two columns, IBAN and SWIFT BIC, take
                        ' positions 42 and 43, the highest indexes read.
                        strOutRec = strOutRec & """" & "" & """" & ";"                     '"Rekening";
                        strOutRec = strOutRec & """" & stratoARec(42) & """" & ";"        '"IBAN";
                        strOutRec = strOutRec & """" & stratoARec(43) & """" & ";"        '"SWIFT BIC";
                        strOutRec = strOutRec & """" & stratoARec(25) & """" & ";"        '"Landcode";
                        ' Position 27 fills the BTW-nummer column.
                        strOutRec = strOutRec & """" & stratoARec(27) & """" & ";"        '"BTW-nummer";

                        ' The VAT percentage is chosen in this order. If position 25 is exactly
                        ' "NL" the result is "21.00". Otherwise it is "21.00" when the lowercased
                        ' position 2 contains "klant", and "0" in every other case. For example,
                        ' BE with "Hosting Klant" gives 21.00, and BE with "Hosting" gives 0.
                        If stratoARec(25) = "NL" Then                                      ' voor Nederland altijd 21% BTW percentage
                            strOutRec = strOutRec & """" & "21.00" & """" & ";"           '"BTW % (0,6,19)";
                        ElseIf InStr(stratoARec(2).ToLower, "klant") <> 0 Then            ' Iedereen met 'klant' in de Produktcode heeft een 21% BTW percentage
                            strOutRec = strOutRec & """" & "21.00" & """" & ";"           '"BTW % (0,6,19)";
                        Else                                                               'omdat het niet NL is én geen 'klant' in de Produktcode, dus 0% BTW
                            strOutRec = strOutRec & """" & "0" & """" & ";"           '"BTW % (0,6,19)";
                        End If

                        ' Type nr is fixed to 1, Relatie Type is left empty, and the Kenmerk
                        ' column receives position 2.
                        strOutRec = strOutRec & """" & "1" & """" & ";"                    ' TypeNr  1 = klant, 2 = leverancier;
                        strOutRec = strOutRec & """" & "" & """" & ";"                     'Relatie Type
                        strOutRec = strOutRec & """" & stratoARec(2) & """" & ";"         '"Product naam"
                        ' Actief is always "ja". Eigen referentie receives position 1.
                        strOutRec = strOutRec & """" & "ja" & """" & ";"                   '"Actief";
                        strOutRec = strOutRec & """" & stratoARec(1) & """" & ";"         '"Eigen referentie";
                        ' Incasso type is fixed to FRST, and both mandate columns are left empty.
                        strOutRec = strOutRec & """" & "FRST" & """" & ";"               '"Incasso type";
                        strOutRec = strOutRec & """" & "" & """" & ";"                 '"Mandaat nr";
                        strOutRec = strOutRec & """" & "" & """" & ";"               ' "Mandaat_datum"
                        ' Position 1 is written a second time, here into the relatie ID column.
                        strOutRec = strOutRec & """" & stratoARec(1) & """" & ";"                     '"PaCS Nummer"
                        ' The last column has no trailing semicolon, so each record has 29 values
                        ' and 28 separators, matching the header.
                        strOutRec = strOutRec & """" & "Standaard" & """"                  '"Templatenaam"

                        ' Records end with a bare line feed, the same terminator the header uses,
                        ' so the whole file has one consistent line ending.
                        AcumulusFile.Write(strOutRec & vbLf)

                    End While

                    ' Close files
                    StratoFile.Close()
                    ' Closing flushes the writer. The success message is appended only when every
                    ' line converted without an exception.
                    AcumulusFile.Close()
                    TextBox1.AppendText("Output file " & AcFileName & " created" & vbCrLf)

                Catch l_Ex As Exception
                    ' Let the user know what went wrong.
                    TextBox1.AppendText("Exception:" & l_Ex.Message)
                    ' The null-conditional calls cover the first run, when a field can still be
                    ' Nothing because opening failed before it was assigned.
                    StratoFile?.Close()
                    AcumulusFile?.Close()
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the order XML, asks for three output files in sequence, then writes one record per
    ''' invoiced order to the file that matches its payment state. Unpaid orders are also logged by
    ''' order number, and orders with no invoice date are logged and skipped.
    ''' </summary>
    Private Sub ButtonFacturen_Click(sender As Object, e As EventArgs) Handles ButtonFacturen.Click
        Dim xmlStrato As New XmlDocument
        Dim nodeList As XmlNodeList
        Dim opfd As New OpenFileDialog
        Dim sfd As New SaveFileDialog
        Dim strInRec As String
        Dim XMLFileName As String
        Dim AcFileBankName As String
        Dim AcFileBankNPName As String
        Dim AcFilePayPalName As String
        Dim strOutRec As String
        Dim interfaceDatum As String
        Dim interfaceDebiteurNaam1 As String
        Dim interfaceDebiteurNaam2 As String
        Dim interfaceDebiteurAdres1 As String
        Dim interfaceDebiteurAdres2 As String
        Dim interfaceDebiteurPostcode As String
        Dim interfaceDebiteurPlaats As String
        Dim interfaceDebiteurEmail As String
        Dim interfaceFactuurNummer As String
        Dim interfaceBtwTarief As String
        Dim interfaceBedragExBtw As String
        Dim interfaceBedragInBtw As String
        Dim interfaceFactuurType As String
        Dim interfaceLand As String
        Dim interfaceBtwNummer As String
        Dim betaalmethode As String
        Dim stratoOrderNum As String
        ' Per-file record counters, reported to TextBox1 once all orders have been written.
        Dim bankFactCount As Integer = 0
        Dim bankFactNPCount As Integer = 0
        Dim payPalFactCount As Integer = 0

        opfd.Title = "Open input file: Strato bestellingen xml"
        opfd.FileName = "Bestellingen.xml"
        opfd.Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*"
        If opfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            XMLFileName = opfd.FileName
            ' The whole XML file is parsed here, before any output file is chosen.
            Try
                ' The whole document is parsed before any save dialog appears. A load failure
                ' therefore exits with only the message logged and no output file created.
                xmlStrato.Load(XMLFileName)
            Catch l_Ex As Exception
                TextBox1.AppendText("Exception:" & l_Ex.Message)
                Exit Sub
            End Try

            ' File selected, now let's open the 3 output files
            sfd.Title = "Open output file: Strato bankfacturen csv"
            sfd.FileName = "StratoBankFacturen.csv"
            sfd.Filter = "Text files (*.csv)|*.csv|All files (*.*)|*.*"
            ' Each writer is created as soon as its own dialog is confirmed, which creates or
            ' overwrites that file. Cancelling a later dialog closes the writers already opened
            ' and leaves those files empty.
            If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                AcFileBankName = sfd.FileName
                AcumulusFileBank = New StreamWriter(AcFileBankName)

                sfd.Title = "Open output file: Strato niet betaalde bankfacturen csv"
                sfd.FileName = "StratoBankFacturenNietBetaald.csv"
                sfd.Filter = "Text files (*.csv)|*.csv|All files (*.*)|*.*"
                If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    AcFileBankNPName = sfd.FileName
                    AcumulusFileBankNP = New StreamWriter(AcFileBankNPName)

                    sfd.Title = "Open output file: Strato PayPal facturen csv"
                    sfd.FileName = "StratoPayPalFacturen.csv"
                    sfd.Filter = "Text files (*.csv)|*.csv|All files (*.*)|*.*"
                    If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        AcFilePayPalName = sfd.FileName
                        AcumulusFilePayPal = New StreamWriter(AcFilePayPalName)

                        Try

                            ' Write the 3 headers
                            AcumulusFilePayPal.WriteLine("datum;debiteur_naam1;debiteur_naam2;debiteur_adres1;debiteur_adres2;debiteur_postcode;debiteur_plaats;debiteur_email;gebruik_bestaande_debiteur;factuurID;factuurnummer;product_omschrijving;product_prijs_per_eenheid_ex_btw;product_btw_tarief;product_aantal;product_subtotaal_ex_btw;product_subtotaal_in_btw;factuur_typenummer;debiteur_land;btw_nummer;ICP soort")
                            ' All three files get the identical 21-column header, so the same
                            ' record layout fits any of them.
                            AcumulusFileBank.WriteLine("datum;debiteur_naam1;debiteur_naam2;debiteur_adres1;debiteur_adres2;debiteur_postcode;debiteur_plaats;debiteur_email;gebruik_bestaande_debiteur;factuurID;factuurnummer;product_omschrijving;product_prijs_per_eenheid_ex_btw;product_btw_tarief;product_aantal;product_subtotaal_ex_btw;product_subtotaal_in_btw;factuur_typenummer;debiteur_land;btw_nummer;ICP soort")
                            AcumulusFileBankNP.WriteLine("datum;debiteur_naam1;debiteur_naam2;debiteur_adres1;debiteur_adres2;debiteur_postcode;debiteur_plaats;debiteur_email;gebruik_bestaande_debiteur;factuurID;factuurnummer;product_omschrijving;product_prijs_per_eenheid_ex_btw;product_btw_tarief;product_aantal;product_subtotaal_ex_btw;product_subtotaal_in_btw;factuur_typenummer;debiteur_land;btw_nummer;ICP soort")

                            ' Put the datarows 
                            nodeList = xmlStrato.DocumentElement.SelectNodes("/Orders/Order")
                            ' The absolute path selects Order elements directly under an Orders
                            ' root. A document with a different root yields no records, but the
                            ' three headers are still written.
                            For Each stratoXMLOrder As XmlNode In nodeList
                                ' Every branch of the date check below assigns this value, so each
                                ' order reaches the routing Select with a defined status.
                                Dim volgorde As OrderStatus

                                ' ordernummer
                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("OrderNumber")) Then
                                    ' A missing OrderNumber becomes "?", which appears in the
                                    ' description column and in the log lines.
                                    stratoOrderNum = stratoXMLOrder.SelectSingleNode("OrderNumber").InnerText
                                Else
                                    stratoOrderNum = "?"
                                End If

                                ' datum
                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("PaidOn")) Then          ' alleen als de rekening betaald is, wordt de datum meegegeven door Strato.
                                    ' Mid keeps the first 10 characters, so a timestamp like
                                    ' YYYY-MM-DDThh:mm:ss becomes YYYY-MM-DD, and shorter text is
                                    ' kept whole. PaidOn is checked before InvoicedOn, so an order
                                    ' that has both dates counts as paid and takes the paid date.
                                    interfaceDatum = Mid(stratoXMLOrder.SelectSingleNode("PaidOn").InnerText, 1, 10) '"datum"
                                    volgorde = OrderStatus.Paid
                                ElseIf Not IsNothing(stratoXMLOrder.SelectSingleNode("InvoicedOn")) Then
                                    interfaceDatum = Mid(stratoXMLOrder.SelectSingleNode("InvoicedOn").InnerText, 1, 10)
                                    volgorde = OrderStatus.NotPaid
                                Else
                                    ' With neither date the order is NotInvoiced, and its record
                                    ' is built but never written.
                                    interfaceDatum = ""
                                    volgorde = OrderStatus.NotInvoiced
                                End If

                                ' De naam kan bestaan uit Naam1 naam2, of uit contactpersoon en  naam (firma), maar mag niet leeg zijn.
                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/Company")) Then
                                    interfaceDebiteurNaam1 = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/Company").InnerText  ' Company
                                    If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/FirstName")) Then
                                        interfaceDebiteurNaam2 = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/FirstName").InnerText & " "  ' firstname
                                    Else
                                        interfaceDebiteurNaam2 = ""
                                    End If
                                    If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/LastName")) Then
                                        interfaceDebiteurNaam2 = interfaceDebiteurNaam2 & stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/LastName").InnerText  ' lastname
                                    End If
                                Else
                                    If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/FirstName")) Then
                                        interfaceDebiteurNaam1 = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/FirstName").InnerText & " "  ' firstname
                                    Else
                                        interfaceDebiteurNaam1 = ""
                                    End If
                                    If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/LastName")) Then
                                        interfaceDebiteurNaam1 = interfaceDebiteurNaam1 & stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/LastName").InnerText  ' lastname
                                    End If
                                    interfaceDebiteurNaam2 = "" ' leeg
                                End If

                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/Street")) Then
                                    interfaceDebiteurAdres1 = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/Street").InnerText  ' street
                                Else
                                    interfaceDebiteurAdres1 = ""
                                End If

                                ' debiteur_adres2 is always empty, so the whole street line goes
                                ' into adres1.
                                interfaceDebiteurAdres2 = "" 'leeg

                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/Zipcode")) Then
                                    interfaceDebiteurPostcode = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/Zipcode").InnerText ' zipcode
                                Else
                                    interfaceDebiteurPostcode = ""
                                End If

                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/City")) Then
                                    interfaceDebiteurPlaats = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/City").InnerText ' city
                                Else
                                    interfaceDebiteurPlaats = ""
                                End If

                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/EMail")) Then
                                    interfaceDebiteurEmail = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/EMail").InnerText
                                Else
                                    interfaceDebiteurEmail = ""
                                End If

                                ' SelectSingleNode returns the first match, so only the first
                                ' Invoice's number is used. It fills both the factuurID and the
                                ' factuurnummer columns.
                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("OrderDocuments/Invoices/Invoice/InvoiceNumber")) Then
                                    interfaceFactuurNummer = stratoXMLOrder.SelectSingleNode("OrderDocuments/Invoices/Invoice/InvoiceNumber").InnerText  'InvoiceNumber
                                Else
                                    interfaceFactuurNummer = ""
                                End If

                                ' Amounts are copied as the raw element text with no numeric
                                ' parsing or reformatting. A missing element becomes "0".
                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("TotalBeforeTax")) Then
                                    interfaceBedragExBtw = stratoXMLOrder.SelectSingleNode("TotalBeforeTax").InnerText  '"Subtotal"
                                Else
                                    interfaceBedragExBtw = "0"
                                End If

                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("GrandTotal")) Then
                                    interfaceBedragInBtw = stratoXMLOrder.SelectSingleNode("GrandTotal").InnerText ' Total amount paid (if paypal)
                                Else
                                    interfaceBedragInBtw = "0"
                                End If

                                ' Only the first LineItem's TaxRate is read, and it is normalized.
                                ' Non-numeric text or any nonzero number becomes "21", so "19"
                                ' gives 21. A numeric zero keeps its original text, so "0.00"
                                ' stays "0.00". A missing TaxRate gives "0".
                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("LineItems/LineItem/TaxRate")) Then
                                    interfaceBtwTarief = stratoXMLOrder.SelectSingleNode("LineItems/LineItem/TaxRate").InnerText
                                    If Not IsNumeric(interfaceBtwTarief) Then
                                        interfaceBtwTarief = "21"
                                    Else
                                        If CDbl(interfaceBtwTarief) <> 0 Then
                                            interfaceBtwTarief = "21"
                                        End If
                                    End If
                                Else
                                    interfaceBtwTarief = "0"
                                End If

                                ' The invoice type is derived as follows. TaxArea "EU" or
                                ' "Duitsland" gives "1" when TotalTax is nonzero or missing, and
                                ' "3" when TotalTax is zero. Any other TaxArea gives "4", and no
                                ' TaxArea at all gives "1".
                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("TaxArea")) Then
                                    strInRec = stratoXMLOrder.SelectSingleNode("TaxArea").InnerText
                                    ' strInRec is reused as scratch, first for the TaxArea text
                                    ' and then for TotalTax.
                                    If strInRec = "EU" Or strInRec = "Duitsland" Then ' BTW binnen de EU
                                        If Not IsNothing(stratoXMLOrder.SelectSingleNode("TotalTax")) Then
                                            strInRec = stratoXMLOrder.SelectSingleNode("TotalTax").InnerText
                                            ' A TotalTax that CDbl cannot convert throws here,
                                            ' which ends the loop through the Catch. Records
                                            ' already written are kept.
                                            If CDbl(strInRec) <> 0 Then  ' er is BTW berekend
                                                interfaceFactuurType = "1"      '42 is ICP  (leveringen binnen de EU (ICP) minimaal 10000 =  Levering van diensten 2016+ EU)
                                            Else
                                                interfaceFactuurType = "3"      'Ondn diensten
                                            End If
                                        Else
                                            interfaceFactuurType = "1"      '42 is ICP  (leveringen binnen de EU (ICP) minimaal 10000 =  Levering van diensten 2016+ EU)
                                        End If
                                    Else    ' BTW buiten de EU (vrijgesteld)
                                        interfaceFactuurType = "4"  ' 41 BTW verlegd
                                    End If

                                Else        ' geen TaxArea
                                    interfaceFactuurType = "1"
                                End If


                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/Country")) Then
                                    interfaceLand = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/Country").InnerText  ' land.
                                Else
                                    interfaceLand = ""
                                End If

                                ' The payment Id is compared later against one exact PayPal text.
                                ' A missing Id becomes "?" and so routes a paid order to the bank
                                ' file.
                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("LineItems/LineItemPayment/Id")) Then
                                    betaalmethode = stratoXMLOrder.SelectSingleNode("LineItems/LineItemPayment/Id").InnerText ' betaalmethode
                                Else
                                    betaalmethode = "?"
                                End If

                                If Not IsNothing(stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/VATID")) Then
                                    interfaceBtwNummer = stratoXMLOrder.SelectSingleNode("Addresses/BillingAddress/VATID").InnerText  'BtwNummer.
                                Else
                                    interfaceBtwNummer = ""
                                End If

                                ' Values are joined without quoting or escaping, so a semicolon
                                ' inside any XML text adds an extra column. The 21 appends follow
                                ' the header order.
                                strOutRec = interfaceDatum & ";"
                                strOutRec = strOutRec & interfaceDebiteurNaam1 & ";"
                                strOutRec = strOutRec & interfaceDebiteurNaam2 & ";"
                                strOutRec = strOutRec & interfaceDebiteurAdres1 & ";"
                                strOutRec = strOutRec & interfaceDebiteurAdres2 & ";"
                                strOutRec = strOutRec & interfaceDebiteurPostcode & ";"
                                strOutRec = strOutRec & interfaceDebiteurPlaats & ";"
                                strOutRec = strOutRec & interfaceDebiteurEmail & ";"
                                ' gebruik_bestaande_debiteur is always "1".
                                strOutRec = strOutRec & "1" & ";"
                                strOutRec = strOutRec & interfaceFactuurNummer & ";"    ' "FactuurId" Wordt nu het nummer van Strato
                                strOutRec = strOutRec & interfaceFactuurNummer & ";"    ' "FactuurNummer"  hierop staat geen Acumulus factuurnummer dus maak hetzelfde als factuurid
                                strOutRec = strOutRec & "Strato order:" & stratoOrderNum & ";"  ' "Omschrijving"
                                strOutRec = strOutRec & interfaceBedragExBtw & ";"
                                strOutRec = strOutRec & interfaceBtwTarief & ";"
                                ' The quantity is always 1, so the ex-VAT amount fills both the
                                ' unit price column and the ex-VAT subtotal column.
                                strOutRec = strOutRec & "1" & ";"         ' Aantal
                                strOutRec = strOutRec & interfaceBedragExBtw & ";"
                                strOutRec = strOutRec & interfaceBedragInBtw & ";"             ' BedragInclBtw
                                strOutRec = strOutRec & interfaceFactuurType & ";"             ' 42=EU,3=leveringen binnen de EU binnen ondernemersregeling btw    4=Buiten de EU  1= leveringen binnen de EU (ICP) minimaal 10000 =  Levering van diensten 2016+ EU
                                strOutRec = strOutRec & interfaceLand & ";"                     ' land van de ontvanger van de goederen/diensten (gewoon het billto land?)
                                strOutRec = strOutRec & interfaceBtwNummer & ";"               'BtwNummer
                                ' The final column is the fixed word Product and has no trailing
                                ' separator.
                                strOutRec = strOutRec & "Product"                              ' ICP soort

                                ' Paid orders go to the PayPal file when the payment Id equals
                                ' "PayPal Websitebetalingen Express" exactly, and to the bank file
                                ' otherwise. Invoiced but unpaid orders go to the unpaid file and
                                ' are logged. Orders never invoiced are only logged. Each written
                                ' record increments exactly one counter.
                                Select Case volgorde
                                    Case OrderStatus.Paid
                                        If betaalmethode = "PayPal Websitebetalingen Express" Then
                                            AcumulusFilePayPal.WriteLine(strOutRec)
                                            payPalFactCount = payPalFactCount + 1
                                        Else                                          ' hier de boekingen van het bankrekening waarvan de factuur al betaald is.
                                            AcumulusFileBank.WriteLine(strOutRec)
                                            bankFactCount = bankFactCount + 1
                                        End If
                                    Case OrderStatus.NotPaid :
                                        Me.TextBox1.AppendText("Order not paid: " & stratoOrderNum & vbCrLf)
                                        AcumulusFileBankNP.WriteLine(strOutRec)
                                        bankFactNPCount = bankFactNPCount + 1
                                    Case OrderStatus.NotInvoiced : TextBox1.AppendText("Order skipped, because not invoiced: " & stratoOrderNum & vbCrLf)
                                    Case Else : TextBox1.AppendText("Program error: no OrderStatus" & vbCrLf)
                                End Select

                            Next

                            ' These closes flush the writers; the Catch below closes them when the
                            ' loop ends with an exception. The counts logged next are the
                            ' records written per file.
                            AcumulusFileBank.Close()
                            ' Closing flushes each writer, so the files are complete before the
                            ' counts below are reported.
                            AcumulusFileBankNP.Close()
                            AcumulusFilePayPal.Close()
                            TextBox1.AppendText("Output file " & AcFileBankName & " created with " & bankFactCount.ToString & " records" & vbCrLf)
                            TextBox1.AppendText("Output file " & AcFileBankNPName & " created with " & bankFactNPCount.ToString & " records" & vbCrLf)
                            TextBox1.AppendText("Output file " & AcFilePayPalName & " created with " & payPalFactCount.ToString & " records" & vbCrLf)

                        Catch l_Ex As Exception
                            ' Let the user know what went wrong.
                            TextBox1.AppendText("Exception:" & l_Ex.Message)
                            ' The exception message is logged, then all three writers close.
                            ' Whatever records were already written stay in their files.
                            AcumulusFileBank.Close()
                            AcumulusFileBankNP.Close()
                            AcumulusFilePayPal.Close()
                        End Try
                    Else
                        ' The PayPal dialog was cancelled, so the two writers already opened are
                        ' closed with only what was written to them, which at this point is
                        ' nothing.
                        AcumulusFileBank.Close()
                        AcumulusFileBankNP.Close()
                    End If
                Else
                    ' The unpaid-file dialog was cancelled, so only the bank writer exists and is
                    ' closed.
                    AcumulusFileBank.Close()
                End If
            End If
        End If
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ' Closes the form and then ends the application's message loop.
        Me.Close()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Order payment state, set per order from which date element is present: PaidOn gives Paid,
    ''' InvoicedOn alone gives NotPaid, and neither gives NotInvoiced.
    ''' </summary>
    Private Enum OrderStatus
        Paid = 0
        NotPaid = 1
        NotInvoiced = 2
    End Enum

End Class
