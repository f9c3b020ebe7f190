' Starts Excel through COM, loads the BExAnalyzer add-in that sits beside the running executable,
' and can then log on and open a query or workbook. The command-line arguments are joined back
' into one path. If that path names an existing file, its lines give the logon fields for the
' add-in's LogOn macro. Only after LogOn returns true is runQuery or runWorkbook called, and any
' unhandled failure ends with Excel being quit.
Imports System.IO
Imports com.sap.bi.et.Communication
Imports System.Runtime.InteropServices
Imports System.Text

Imports System.Reflection
Imports System.Globalization
Imports System.Threading

Module BExAnalyzer

    Public ReadOnly Property AlreadyStarted() As String
        Get
            ' Looks up text 784 of the RSR_BEXANALYZER_TEXT pool, passing the English wording
            ' along with the key.
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "784", _
                        "Please close Excel before you start the BExAnalyzer")
        End Get
    End Property

    Friend ReadOnly Property BusinessExplorer() As String
        Get
            Return BExTextPool.BWTextReport("RSR_BEXANALYZER_TEXT", "687", _
                        "Business Explorer")
        End Get
    End Property

    Public Sub Main(ByVal ParamArray args() As String)

        Dim oExcel
        Dim servername, UserName, Password, SystemNumber, ClientNumber As String
        Dim language, historyfile, xQuery, xWorkbook As String
        Dim db, path, dataRes As String

        Try

            ' Arguments are rejoined with single spaces, so a path the shell split apart is
            ' rebuilt; for example "a" and "b.txt" become "a b.txt".
            Dim strParameters As New StringBuilder
            Dim first As Boolean = True
            If args.Length > 0 Then
                For Each parameter As String In args
                    If first = False Then
                        strParameters.Append(" ")
                    End If
                    first = False
                    strParameters.Append(parameter)
                Next
            End If

            servername = ""
            SystemNumber = ""
            ClientNumber = ""
            UserName = ""
            language = ""
            Password = ""
            xQuery = ""
            db = "PUBLIC"
            xWorkbook = ""

            ' The add-in is expected in the executable's folder, with the same base name and an
            ' .xla extension.
            path = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace("BExAnalyzer.exe", "BExAnalyzer.xla")

            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            oExcel = CreateObject("Excel.Application")
            ' Indexing workbooks by a name that is not loaded raises a COMException, so the catch
            ' branch opens the add-in in that case; RunAutoMacros(1) runs its open macros.
            Try
                'this could only work for monolithic installed BExAnalyzer
                If (oExcel.workbooks("BExAnalyzer.xla") IsNot Nothing) Then
                    oExcel.workbooks.open(path).runautomacros(1)
                End If
            Catch ex As COMException
                oExcel.workbooks.open(path).RunAutoMacros(1)
            End Try

            'Open History file
            If (File.Exists(strParameters.ToString)) Then
                Using myFile As StreamReader = File.OpenText(strParameters.ToString)
                    ' The first line is skipped, and the second holds the fields after a "Data="
                    ' prefix.
                    myFile.ReadLine()
                    Dim data As String
                    Dim paras() As String
                    data = myFile.ReadLine()
                    data = data.Replace("Data=", "")
                    ' Fields are positional: client, user, language, server, system number,
                    ' workbook, query, password. Any missing trailing fields keep their empty
                    ' defaults.
                    paras = data.Split(New Char() {","c})
                    If (paras.Length >= 1) Then
                        ClientNumber = paras(0)
                    End If
                    If (paras.Length >= 2) Then
                        UserName = paras(1)
                    End If
                    If (paras.Length >= 3) Then
                        language = paras(2)
                    End If
                    If (paras.Length >= 4) Then
                        servername = paras(3)
                    End If
                    If (paras.Length >= 5) Then
                        SystemNumber = paras(4)
                    End If
                    If (paras.Length >= 6) Then
                        xWorkbook = paras(5)
                    End If
                    If (paras.Length >= 7) Then
                        xQuery = paras(6)
                    End If
                    If (paras.Length >= 8) Then
                        Password = paras(7)
                    End If
                    historyfile = myFile.ReadLine()
                    dataRes = myFile.ReadLine()
                End Using
                oExcel.visible = True
                Try
                    ' Long.Parse throws a FormatException for an empty or non-numeric system
                    ' number; it is caught below, so Excel stays open without a logon.
                    Dim ok As Boolean = oExcel.run("LogOn", UserName, ClientNumber, servername, Long.Parse(SystemNumber), Password, language, historyfile, dataRes)

                    If ok Then
                        ' A query wins over a workbook when both are given.
                        If xQuery <> "" Then
                            oExcel.run("runQuery", xQuery)
                        ElseIf xWorkbook <> "" Then
                            oExcel.run("runWorkbook", xWorkbook)
                        End If
                    End If
                Catch ex As FormatException

                End Try

            Else
                oExcel.visible = True
            End If

        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            If Not oExcel Is Nothing Then
                oExcel.quit()
            End If
        End Try

    End Sub

End Module
