' Stand-in for the Chilkat Zip component, which can't be had here. It writes real zip files
' through System.IO.Compression. No unlock code is confirmed: UnlockComponent refuses unless a
' test's own call has set UnlockedByTest.
Imports System.IO.Compression

Namespace Chilkat
    Public Class Zip
        Implements IDisposable

        ''' <summary>
        ''' Only the test assembly can set this, so that tests begin behind the unlock check.
        ''' </summary>
        Friend Shared UnlockedByTest As Boolean = False

        Private mZipPath As String
        Private mEntries As New List(Of KeyValuePair(Of String, String))

        Public Function UnlockComponent(ByVal unlockCode As String) As Boolean
            Return UnlockedByTest
        End Function

        Public Function NewZip(ByVal zipPath As String) As Boolean
            mZipPath = zipPath
            mEntries.Clear()
            Return True
        End Function

        ''' <summary>
        ''' Adds the folder's files under their paths relative to it; False when there is no such
        ''' folder.
        ''' </summary>
        Public Function AppendFiles(ByVal folder As String, ByVal recurse As Boolean) As Boolean
            If Not Directory.Exists(folder) Then Return False
            Dim root As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            For Each f As String In Directory.GetFiles(root, "*", If(recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                mEntries.Add(New KeyValuePair(Of String, String)(f.Substring(root.Length).Replace(Path.DirectorySeparatorChar, "/"c), f))
            Next
            Return True
        End Function

        Public Function WriteZipAndClose() As Boolean
            Try
                Using archive As ZipArchive = ZipFile.Open(mZipPath, ZipArchiveMode.Create)
                    For Each entry As KeyValuePair(Of String, String) In mEntries
                        archive.CreateEntryFromFile(entry.Value, entry.Key)
                    Next
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mEntries.Clear()
        End Sub
    End Class
End Namespace
