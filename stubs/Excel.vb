' Stand-in for Excel, a host program that can't be had here. CreateObject("Excel.Application")
' makes it through its ProgId; each member writes one line of what Excel was asked.
Namespace Excel

    ''' <summary>
    ''' Run never carries out a macro as Excel does: it fails only when no workbook is open, returns
    ''' True for LogOn and returns Nothing for any other name.
    ''' </summary>
    <ProgId("Excel.Application")>
    Public Class Application

        Public ReadOnly Property Workbooks As New Workbooks

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
                Console.WriteLine("Visible " & value)
            End Set
        End Property
        Private _visible As Boolean

        ' LogOn stands in for the add-in's sign-in to its server.
        Public Function Run(ByVal macro As String, ByVal ParamArray args() As Object) As Object
            If Workbooks.books.Count = 0 Then Throw New COMException("No workbook holds the macro " & macro)
            Console.WriteLine("Run " & macro & " " & String.Join(", ", args))
            If macro = "LogOn" Then Return True
            Return Nothing
        End Function

        Public Sub Quit()
            Console.WriteLine("Quit")
        End Sub

    End Class

    Public Class Workbooks

        Friend ReadOnly books As New Dictionary(Of String, Workbook)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal name As String) As Workbook
            Get
                If Not books.ContainsKey(name) Then Throw New COMException("No open workbook " & name)
                Return books(name)
            End Get
        End Property

        Public Function Open(ByVal path As String) As Workbook
            If Not File.Exists(path) Then Throw New COMException("No such file " & path)
            Console.WriteLine("Open " & path)
            Dim name As String = System.IO.Path.GetFileName(path)
            books(name) = New Workbook(name)
            Return books(name)
        End Function

    End Class

    Public Class Workbook

        Private ReadOnly name As String

        Public Sub New(ByVal name As String)
            Me.name = name
        End Sub

        Public Sub RunAutoMacros(ByVal which As Integer)
            Console.WriteLine("RunAutoMacros " & which & " " & name)
        End Sub

    End Class

End Namespace
