' Stand-in for Microsoft Word and its interop assembly, Microsoft.Office.Interop.Word, which can't be had
' here. It holds only the members that MainWindow calls. A document is its file's lines, one paragraph a
' line; the proofing flags are kept in memory, and Save writes the lines back. On Windows with Word
' installed, the Office interop assembly is referenced in its place.
Imports System.IO

Public Enum WdSaveFormat
    wdFormatDocument = 0
    wdFormatRTF = 6
    wdFormatDocumentDefault = 16
End Enum

Public Enum WdCompatibilityMode
    wdCurrent = 65535
End Enum

Public Enum WdSaveOptions
    wdDoNotSaveChanges = 0
End Enum

Public Class Application
    Public Property Visible As Boolean

    Public ReadOnly Property Documents As New Documents

    Public Sub Activate()
    End Sub

    Public Sub Quit(Optional SaveChanges As WdSaveOptions = WdSaveOptions.wdDoNotSaveChanges)
    End Sub
End Class

Public Class Documents
    Public Function Open(FileName As String, Optional ConfirmConversions As Boolean = False, Optional OpenAndRepair As Boolean = False) As Document
        Return New Document(FileName)
    End Function
End Class

Public Class Document
    Private msFileName As String
    Private ReadOnly msLines As String()

    Friend Sub New(FileName As String)
        msLines = File.ReadAllLines(FileName)
        msFileName = FileName
        Paragraphs = New Paragraphs(msLines.Length)
    End Sub

    Public ReadOnly Property Paragraphs As Paragraphs

    Public Property SpellingChecked As Boolean

    Public Property Saved As Boolean

    Public Sub SetCompatibilityMode(Mode As WdCompatibilityMode)
    End Sub

    Public Sub Save()
        File.WriteAllLines(msFileName, msLines)
    End Sub

    Public Sub SaveAs2(FileName As String, Optional FileFormat As WdSaveFormat = WdSaveFormat.wdFormatDocumentDefault, Optional CompatibilityMode As WdCompatibilityMode = WdCompatibilityMode.wdCurrent)
        msFileName = FileName
        Save()
    End Sub

    Public Sub Close(Optional SaveChanges As WdSaveOptions = WdSaveOptions.wdDoNotSaveChanges)
    End Sub
End Class

Public Class Paragraphs
    Private ReadOnly moItems As New List(Of Paragraph)

    Friend Sub New(iCount As Integer)
        For iLoop As Integer = 1 To iCount
            moItems.Add(New Paragraph)
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moItems.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Integer) As Paragraph
        Get
            Return moItems(Index - 1)
        End Get
    End Property
End Class

Public Class Paragraph
    Public ReadOnly Property Range As New Range
End Class

Public Class Range
    Public Property NoProofing As Boolean

    Public Property SpellingChecked As Boolean
End Class
