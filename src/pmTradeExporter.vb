' Writes each entry of the position dictionary to the trade file as a "key,value" line, replacing
' any existing file. An old file that cannot be deleted is reported as locked and nothing is
' written. Any failure while opening or writing shows an I/O error box instead of throwing, and
' the writer and stream are closed afterwards in every case.
Imports System.IO


Public Class pmTradeExporter

    Public Sub New()
    End Sub

    Public Sub SavePositionList(ByVal sTradeFile As String, ByRef p As Dictionary(Of String, Integer))
        Dim fi As New FileInfo(sTradeFile)
        Dim stream As Stream
        Dim writer As StreamWriter
        ' The old file is deleted first, so a file held open elsewhere is reported before anything
        ' is opened.
        If fi.Exists Then
            Try
                File.Delete(sTradeFile)
            Catch ex As Exception
                pmMessageBoxes.DialogMgr.Instance().ErrorBox(pmResources.Properties.Resources.ERROR_SHARING_VIOLATION, String.Format(pmResources.Properties.Resources.ERROR_TRADE_EXPORT_FILE_LOCKED, sTradeFile))
                Return
            End Try
        End If
        stream = Nothing
        writer = Nothing
        Try
            stream = fi.Open(FileMode.Create, FileAccess.Write)
            writer = New StreamWriter(stream)
            Dim line As String = ""
            For Each position As KeyValuePair(Of String, Integer) In p
                ' For example, key "ES" with value -2 gives the line "ES,-2".
                line = position.Key & "," & position.Value.ToString()
                writer.WriteLine(line)
            Next position
            ' Flushed here, so a write that fails (a full disk, say) is reported below.
            writer.Flush()
        Catch ex As Exception
            pmMessageBoxes.DialogMgr.Instance().ErrorBox(pmResources.Properties.Resources.ERROR_IO_ERROR, String.Format(pmResources.Properties.Resources.ERROR_TRADE_EXPORT_FILE_ERROR, sTradeFile))
        Finally
            ' Each close has its own Try, so a failure closing the writer still lets the stream be
            ' closed.
            Try
                If writer IsNot Nothing Then
                    writer.Close()
                End If
            Catch ex As Exception
            End Try
            Try
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

End Class
