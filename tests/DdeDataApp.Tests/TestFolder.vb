Imports System.IO
Imports System.Threading
Imports NUnit.Framework

<Assembly: Timeout(60000)>

''' <summary>
''' One working folder for the whole run: Log_Control fixes its log path on first use, so TempDir
''' is set here before anything logs. Each test gets a fresh quavitor folder.
''' </summary>
<SetUpFixture>
Public Class TestFolder
    Public Shared Root As String

    <OneTimeSetUp>
    Public Sub CreateRoot()
        Root = Path.Combine(Path.GetTempPath(), "DdeDataApp.Tests." & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(Root & "tridot")
        Connection_Control.TempDir = Root
    End Sub

    <OneTimeTearDown>
    Public Sub DeleteRoot()
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>Empties quavitor and writes the consumer's two lists.</summary>
    Public Shared Sub Prepare(BondList As IEnumerable(Of String), Fields As IEnumerable(Of String))
        If Directory.Exists(Root & "quavitor") Then Directory.Delete(Root & "quavitor", True)
        Directory.CreateDirectory(Root & "quavitor")
        File.WriteAllLines(Root & "quavitor/BondList.csv", BondList)
        File.WriteAllLines(Root & "quavitor/DdeFields.csv", Fields)
    End Sub

    ''' <summary>The lines of DdeOutPut{Index}.txt as written so far.</summary>
    Public Shared Function Output(Optional Index As Integer = 0) As List(Of String)
        Dim FileName As String = Root & "quavitor/DdeOutPut" & Index & ".txt"
        Dim Lines As New List(Of String)
        If Not File.Exists(FileName) Then Return Lines
        Using sr As New StreamReader(New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Dim Line As String = sr.ReadLine()
            While Line IsNot Nothing
                Lines.Add(Line)
                Line = sr.ReadLine()
            End While
        End Using
        Return Lines
    End Function

    ''' <summary>The records of DdeOutPut0.txt, without the line number before and ",#" after.</summary>
    Public Shared Function Records() As List(Of String)
        Return Output().ConvertAll(Function(Line) Line.Substring(Line.IndexOf(",") + 1).Replace(",#", ""))
    End Function

    ''' <summary>Waits up to ten seconds for Record to be written.</summary>
    Public Shared Function WaitFor(Record As String) As Boolean
        For i = 1 To 100
            If Records().Contains(Record) Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function
End Class
