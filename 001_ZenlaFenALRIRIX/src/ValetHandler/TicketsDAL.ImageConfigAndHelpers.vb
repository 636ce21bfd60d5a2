' Adds three private helpers to the tickets data-access class. One loads configuration rows whose
' keys start with "image_" through a stored procedure. One turns a local path or web address into
' image bytes. One copies parking damage entries into a four-column DataTable. They do not call
' each other, and the only state any of them writes is the _PropertyID field set by the
' configuration lookup.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler

    ''' <summary>
    ''' Represents a tickets generic SQL DAL.
    ''' </summary>
    Partial Public Class TicketsDAL
        Inherits GenericDALv2(Of TicketInformation)


        ''' <summary>
        ''' Returns the list built by the base class's GetListFromCommand. Any failure is logged
        ''' through _log and rethrown, so callers get an exception rather than an empty or Nothing
        ''' result.
        ''' </summary>
        Private Function GetImageConfig() As List(Of ConfigSystemItem)
            Dim sqlComm As SqlClient.SqlCommand
            Try

                sqlComm = New SqlCommand("syst.GetConfigSystemByKeyPrefixOrConfigKey")
                sqlComm.CommandType = Data.CommandType.StoredProcedure
                sqlComm.Parameters.Clear()

                sqlComm.Parameters.Add("@KeyPrefix", SqlDbType.NVarChar, 100).Value = "image_"

                ' PropertyID is re-read from configuration on every call, with "1" as the default,
                ' and stored in _PropertyID before it is used.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                ' @PropertyID is sent only when the value exceeds 1. With the default of "1", the
                ' procedure receives only @KeyPrefix.
                If _PropertyID > 1 Then
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                Return MyBase.GetListFromCommand(Of ConfigSystemItem)(sqlComm)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "GetImageConfig"), ex)
                GetImageConfig = Nothing
                Throw
            Finally
                ' This runs after both the return and the rethrow, so the command is disposed
                ' either way.
                If Not sqlComm Is Nothing Then sqlComm.Dispose()
                sqlComm = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Every exception is swallowed, so callers get Nothing for a missing local file or any
        ''' failure. Local files come back as their raw bytes. Web images are re-encoded.
        ''' </summary>
        Private Function ReadJPGIntoByteArray(ByVal sFilename As String) As Byte()
            Try


                sFilename = UtilsHandler.RemoveDoubleWhack(sFilename)
                If Not sFilename.Contains("http") Then


                    If (System.IO.File.Exists(sFilename)) Then

                        Dim fs As New IO.FileStream(sFilename, IO.FileMode.Open, IO.FileAccess.Read)
                        Dim br As New IO.BinaryReader(fs)
                        Dim B() As Byte
                        B = br.ReadBytes(br.BaseStream.Length)
                        br.Close()
                        br = Nothing

                        Return B
                    End If
                Else

                    Dim bmp As New System.Windows.Media.Imaging.BitmapImage()
                    bmp.BeginInit()
                    ' OnLoad decodes the whole image during EndInit, so the bitmap no longer needs
                    ' the memory stream afterwards.
                    bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                    bmp.StreamSource = New IO.MemoryStream(New System.Net.WebClient().DownloadData(sFilename))
                    bmp.EndInit()
                    Dim ms As New IO.MemoryStream()
                    Dim encoder As New System.Windows.Media.Imaging.JpegBitmapEncoder()
                    Try
                        ' Downloaded images are always returned as JPEG at quality 50, whatever
                        ' their source format.
                        encoder.QualityLevel = 50
                        encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bmp))
                        encoder.Save(ms)
                        Return ms.ToArray()
                    Catch ex As Exception
                        Return Nothing
                    Finally
                        bmp = Nothing
                        encoder = Nothing
                    End Try
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' A Nothing or empty list yields a table with the four columns and zero rows.
        ''' </summary>
        Private Function CreateDamageTable(ByVal list As List(Of ParkingDamage)) As DataTable
            Dim table As DataTable = New DataTable("temp")
            Dim damageTypeID = New DataColumn("DamageTypeID", Type.GetType("System.Int32"))
            Dim damageNotes = New DataColumn("DamageNotes", Type.GetType("System.String"))
            Dim top As DataColumn = New DataColumn("Top", Type.GetType("System.Int32"))
            Dim left As DataColumn = New DataColumn("left", Type.GetType("System.Int32"))
            table.Columns.Add(damageTypeID)
            table.Columns.Add(damageNotes)
            table.Columns.Add(top)
            table.Columns.Add(left)
            If list IsNot Nothing AndAlso list.Count > 0 Then
                For Each item In list
                    ' The array is sized 3, which in Visual Basic gives four slots (0 to 3).
                    ' Rows.Add fills the columns in the order they were added above.
                    Dim values(3) As Object
                    values(0) = item.DamageTypeID
                    values(1) = item.DamageNotes
                    values(2) = item.Top
                    values(3) = item.Left
                    table.Rows.Add(values)
                Next
            End If
            Return table
        End Function
    End Class
End Namespace
