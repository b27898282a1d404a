' Keeps application settings in files in the application's base directory: a key=value text file
' holding two string settings, and three XML files that each hold one table of string columns.
' GetSettings reads the text file into two private fields. The Get and Set accessors read and
' change those fields in memory, and SaveSettings writes them back to the file, so GetSettings
' must run first or the getters return Nothing. Each Get...DataSet method first writes a one-row
' default XML file if none exists, then reads that file into a DataSet the caller passes in. The
' matching Save method writes a DataSet back to the same file.
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.IO

Public Class AppConfig

    ''' <summary>
    ''' These two fields are shared by GetSettings, SaveSettings and the accessors. They stay
    ''' Nothing until GetSettings runs or a setter is called.
    ''' </summary>
    Dim PaymentGateway As String
    Dim Portnumber As String

    ''' <summary>
    ''' If a key appears twice in the file, NameValueCollection.Add keeps both values, and Get later
    ''' returns them joined by a comma, as in "9600,9700".
    ''' </summary>
    Public Sub GetSettings()
        Dim mySettings As New NameValueCollection
        Dim myconfigfile As String
        Dim myconfigdata As String
        Dim position As Integer
        Dim SettingKey As String
        Dim SettingValue As String

        myconfigfile = GetConfigFilePath()

        ' On first run the file is created with defaults, so the read below has a file to open and
        ' the fields come back filled.
        If File.Exists(myconfigfile) = False Then
            Using sw As StreamWriter = File.CreateText(myconfigfile)
                sw.WriteLine("PaymentGateway=Open Edge PayMover")
                sw.WriteLine("Portnumber=9600")
                sw.Flush()
                sw.Close()
            End Using
        End If

        Using sr As StreamReader = File.OpenText(myconfigfile)
            Do While sr.Peek() >= 0
                myconfigdata = sr.ReadLine()
                ' InStr is 1-based and splits at the first "=", so a value may itself contain "=".
                ' For "Portnumber=9600", position is 11, the key is chars 1-10 and the value
                ' starts at 12. A line without "=", such as a blank one, is passed over.
                position = InStr(myconfigdata, "=")
                If position = 0 Then Continue Do
                SettingKey = Mid(myconfigdata, 1, position - 1)
                ' The length argument reaches past the end of the string, and Mid stops at the
                ' last character. For "Portnumber=9600" this gives "9600", and "Portnumber=" gives
                ' an empty value.
                SettingValue = Mid(myconfigdata, position + 1, myconfigdata.Length)
                mySettings.Add(SettingKey, SettingValue)
            Loop
            sr.Close()
        End Using

        ' Get returns Nothing for a key the file lacks, so a hand-edited file without these lines
        ' leaves the fields Nothing.
        PaymentGateway = mySettings.Get("PaymentGateway")
        Portnumber = mySettings.Get("Portnumber")

    End Sub

    ''' <summary>
    ''' Rewrites the whole file with only the two keys, so any other lines a user added are lost. A
    ''' field that is still Nothing is written as "Key=" with an empty value, because &amp; treats
    ''' Nothing as an empty string.
    ''' </summary>
    Public Sub SaveSettings()
        Dim mySettings As New NameValueCollection
        Dim myconfigdata As String
        Dim position As Integer

        mySettings.Add("PaymentGateway", PaymentGateway)
        mySettings.Add("Portnumber", Portnumber)

        Using sw As StreamWriter = File.CreateText(GetConfigFilePath())
            ' Keys are written in the order they were added, so PaymentGateway always comes before
            ' Portnumber.
            For position = 0 To mySettings.Count - 1
                myconfigdata = mySettings.GetKey(position) & "=" & mySettings.Get(position)
                sw.WriteLine(myconfigdata)
            Next
            sw.Flush()
            sw.Close()
        End Using
    End Sub

    Private Function GetConfigFilePath() As String
        Dim myconfigfile As String

        myconfigfile = System.AppDomain.CurrentDomain.BaseDirectory & "SolnoRen.ini"
        Return myconfigfile
    End Function

    Private Function GetPPIConfigFilePath() As String
        Dim myconfigfile As String

        myconfigfile = System.AppDomain.CurrentDomain.BaseDirectory & "PPISettings.xml"
        Return myconfigfile
    End Function

    Private Function GetChargeItProConfigFilePath() As String
        Dim myconfigfile As String

        myconfigfile = System.AppDomain.CurrentDomain.BaseDirectory & "ChargeItProSettings.xml"
        Return myconfigfile
    End Function

    Private Function GetPiConnectConfigFilePath() As String
        Dim myconfigfile As String

        myconfigfile = System.AppDomain.CurrentDomain.BaseDirectory & "PiConnectSettings.xml"
        Return myconfigfile
    End Function

    Public Function GetPaymentGateway() As String
        GetPaymentGateway = PaymentGateway
    End Function

    Public Sub SetPaymentGateway(ByVal NewPaymentGateway As String)
        PaymentGateway = NewPaymentGateway
    End Sub

    Public Function GetPortnumber() As String
        GetPortnumber = Portnumber
    End Function

    Public Sub SetPortnumber(ByVal NewPortnumber As String)
        Portnumber = NewPortnumber
    End Sub

    ''' <summary>
    ''' The local DataSet and table only build the default file. The settings reach the caller
    ''' through ReadXml on the DataSet passed in. No schema is stored, so ReadXml infers the table
    ''' and columns from the elements, and every value comes back as a string.
    ''' </summary>
    Public Sub GetPPIDataSet(ByVal PPIDataSet As DataSet)
        Dim PPIXMLDataSet As New DataSet("PPIData")
        Dim PpiXmlTable As New DataTable("PPISettings")
        Dim PPIXMLFile As String
        Dim PPIDataRow As DataRow

        PPIXMLFile = GetPPIConfigFilePath()
        If File.Exists(PPIXMLFile) = False Then
            ' Create new table
            PpiXmlTable.Columns.Add("CompanyID", Type.GetType("System.String"))
            PpiXmlTable.Columns.Add("AccountToken", Type.GetType("System.String"))
            PpiXmlTable.Columns.Add("TransID", Type.GetType("System.String"))

            ' Add table to primary DataSet
            PPIXMLDataSet.Tables.Add(PpiXmlTable)

            ' Add some data to the table.
            PPIDataRow = PPIXMLDataSet.Tables("PPISettings").NewRow()
            ' Empty strings are used instead of leaving the row unset, because WriteXml leaves out
            ' null column values. Without them, the columns would be missing from the file and
            ' could not be inferred on reading.
            PPIDataRow("CompanyID") = ""
            PPIDataRow("AccountToken") = ""
            PPIDataRow("TransID") = ""
            PpiXmlTable.Rows.Add(PPIDataRow)

            ' Save XML with no schema
            PPIXMLDataSet.WriteXml(PPIXMLFile, XmlWriteMode.IgnoreSchema)
        End If

        ' Open file
        Using PPIDataFilestream As New FileStream(PPIXMLFile, FileMode.Open)

            ' Read XML into dataset
            PPIDataSet.ReadXml(PPIDataFilestream)

            ' Close file
            PPIDataFilestream.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Works like GetPPIDataSet, but uses the ChargeItPro file and its three columns.
    ''' </summary>
    Public Sub GetChargeItProDataSet(ByVal ChargeItProDataSet As DataSet)
        Dim ChargeItProXMLDataSet As New DataSet("ChargeItProData")
        Dim ChargeItProXmlTable As New DataTable("ChargeItProSettings")
        Dim xmlfile As String
        Dim xmlTableRow As DataRow

        xmlfile = GetChargeItProConfigFilePath()
        If File.Exists(xmlfile) = False Then
            ' Create new table
            ChargeItProXmlTable.Columns.Add("CompanyID", Type.GetType("System.String"))
            ChargeItProXmlTable.Columns.Add("LocationID", Type.GetType("System.String"))
            ChargeItProXmlTable.Columns.Add("MerchantID", Type.GetType("System.String"))

            ' Add table to primary DataSet
            ChargeItProXMLDataSet.Tables.Add(ChargeItProXmlTable)

            ' Add some data to the table.
            xmlTableRow = ChargeItProXMLDataSet.Tables("ChargeItProSettings").NewRow()
            ' Empty strings keep every column element in the seeded file, so all three columns are
            ' found when it is read back.
            xmlTableRow("CompanyID") = ""
            xmlTableRow("LocationID") = ""
            xmlTableRow("MerchantID") = ""
            ChargeItProXmlTable.Rows.Add(xmlTableRow)

            ' Save XML with no schema
            ChargeItProXMLDataSet.WriteXml(xmlfile, XmlWriteMode.IgnoreSchema)
        End If

        ' Open file
        Using DataFilestream As New FileStream(xmlfile, FileMode.Open)

            ' Read XML into dataset
            ChargeItProDataSet.ReadXml(DataFilestream)

            ' Close file
            DataFilestream.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Works like GetPPIDataSet, but uses the PiConnect file and its four columns.
    ''' </summary>
    Public Sub GetPiConnectDataSet(ByVal PiConnectDataSet As DataSet)
        Dim PiConnectXMLDataSet As New DataSet("PiConnectData")
        Dim PiConnectXmlTable As New DataTable("PiConnectSettings")
        Dim xmlfile As String
        Dim xmlTableRow As DataRow

        xmlfile = GetPiConnectConfigFilePath()
        If File.Exists(xmlfile) = False Then
            ' Create new table
            PiConnectXmlTable.Columns.Add("CompanyID", Type.GetType("System.String"))
            PiConnectXmlTable.Columns.Add("AccountID", Type.GetType("System.String"))
            PiConnectXmlTable.Columns.Add("DeviceSN", Type.GetType("System.String"))
            PiConnectXmlTable.Columns.Add("TransID", Type.GetType("System.String"))

            ' Add table to primary DataSet
            PiConnectXMLDataSet.Tables.Add(PiConnectXmlTable)

            ' Add some data to the table.
            xmlTableRow = PiConnectXMLDataSet.Tables("PiConnectSettings").NewRow()
            ' As in the other seeds, empty strings make all four column elements appear in the
            ' XML.
            xmlTableRow("CompanyID") = ""
            xmlTableRow("AccountID") = ""
            xmlTableRow("DeviceSN") = ""
            xmlTableRow("TransID") = ""
            PiConnectXmlTable.Rows.Add(xmlTableRow)

            ' Save XML with no schema
            PiConnectXMLDataSet.WriteXml(xmlfile, XmlWriteMode.IgnoreSchema)
        End If

        ' Open file
        Using DataFilestream As New FileStream(xmlfile, FileMode.Open)

            ' Read XML into dataset
            PiConnectDataSet.ReadXml(DataFilestream)

            ' Close file
            DataFilestream.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites the PPI file with whatever tables the DataSet holds. Because no schema is
    ''' written, the next GetPPIDataSet infers the columns again from the rows alone.
    ''' </summary>
    Public Sub SavePPIDataSet(ByVal PPIDataSet As DataSet)
        Dim PPIXMLFile As String

        PPIXMLFile = GetPPIConfigFilePath()

        ' Save XML with no schema
        PPIDataSet.WriteXml(PPIXMLFile, XmlWriteMode.IgnoreSchema)
    End Sub

    ''' <summary>
    ''' Replaces the ChargeItPro file in full. The caller's DataSet decides which tables and columns
    ''' remain.
    ''' </summary>
    Public Sub SaveChargeItProDataSet(ByVal ChargeItProDataSet As DataSet)
        Dim xmlfile As String

        xmlfile = GetChargeItProConfigFilePath()

        ' Save XML with no schema
        ChargeItProDataSet.WriteXml(xmlfile, XmlWriteMode.IgnoreSchema)
    End Sub

    ''' <summary>
    ''' Replaces the PiConnect file in full, without schema, in the same way as the other two Save
    ''' methods.
    ''' </summary>
    Public Sub SavePiConnectDataSet(ByVal PiConnectDataSet As DataSet)
        Dim xmlfile As String

        xmlfile = GetPiConnectConfigFilePath()

        ' Save XML with no schema
        PiConnectDataSet.WriteXml(xmlfile, XmlWriteMode.IgnoreSchema)
    End Sub
End Class
