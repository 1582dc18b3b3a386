' Stand-in for Ionic.Utils.Zip, the old namespace of DotNetZip. The served DotNetZip 1.16.0
' names it Ionic.Zip; these classes hand the work on to it, with only the members the program
' calls.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq

Namespace Ionic.Utils.Zip

    Public Class ZipFile
        Implements IEnumerable(Of ZipEntry)
        Private ReadOnly zip As Global.Ionic.Zip.ZipFile

        Private Sub New(ByVal zip As Global.Ionic.Zip.ZipFile)
            Me.zip = zip
        End Sub

        Public Shared Function Read(ByVal zipFileName As String) As ZipFile
            Return New ZipFile(Global.Ionic.Zip.ZipFile.Read(zipFileName))
        End Function

        Public Sub ExtractAll(ByVal path As String)
            zip.ExtractAll(path, Global.Ionic.Zip.ExtractExistingFileAction.Throw)
        End Sub

        Public Sub ExtractAll(ByVal path As String, ByVal wantOverwrite As Boolean)
            zip.ExtractAll(path, If(wantOverwrite, Global.Ionic.Zip.ExtractExistingFileAction.OverwriteSilently, Global.Ionic.Zip.ExtractExistingFileAction.Throw))
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ZipEntry) Implements IEnumerable(Of ZipEntry).GetEnumerator
            ' Each enumeration builds new ZipEntry objects that carry only FileName. DotNetZip's
            ' own enumeration yields the archive's live entries, with their other members.
            Return zip.Entries.Select(Function(e) New ZipEntry(e.FileName)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ZipEntry
        Public ReadOnly FileName As String

        Friend Sub New(ByVal fileName As String)
            Me.FileName = fileName
        End Sub
    End Class

End Namespace
