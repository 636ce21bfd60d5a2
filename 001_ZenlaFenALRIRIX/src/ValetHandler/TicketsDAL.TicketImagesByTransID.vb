' Builds a TicketImageInformation for one parking transaction by finding which of its vehicle
' photos exist under an image root, which may be a local folder or an http address. The ticket
' comes either from the caller or from the val.RetrieveTicketInformation stored procedure, and its
' ticket number and arrival time form every file name. Configuration items supply the image root,
' the file extension and one suffix letter per camera view, for both entry and exit. Each
' candidate path is checked with UtilsHandler.ImageExists, and each one found is stored on the
' matching URL property. Any exception that escapes is logged, the result is dropped and the
' exception is rethrown to the caller.
Imports System.IO
Imports System.Reflection
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler

    Partial Public Class TicketsDAL
        Inherits GenericDALv2(Of TicketInformation)

        ''' <summary>
        ''' TransID is read only when pTicket is Nothing; when a ticket is passed in, the
        ''' ParkingTransID on the result comes from that ticket. When ConfigSystemList is Nothing,
        ''' both the image root and the image keys come from other sources. On success an item is
        ''' always returned, even with no images found, because every failure path ends in a throw.
        ''' </summary>
        Public Function RetrieveTicketImagesByTransID(TransID As Long, Optional pTicket As TicketInformation = Nothing, Optional ConfigSystemList As List(Of ConfigSystemItem) = Nothing) As TicketImageInformation
            ' Created before the work starts so the config loop can fill in the letters and the
            ' image type before any file name is built.
            Dim item As New TicketImageInformation
            Dim ticketInfo As TicketInformation = Nothing
            Dim sIDNumber, sImagesFolder As String

            Dim ArrivalDateTime As Date
            Dim sImageSubfolder, sArrivalTime As String
            Dim ds As DataSet
            ' Decides at the end whether the result carries the ticket's ParkingTransID.
            Dim bHasImages As Boolean = False

            Try
                _log.Info($"{MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
                ' Use the caller's ticket if one is given, which skips the database call.
                If pTicket Is Nothing Then
                    _log.Info("pticket is nothing")
                    _log.Info($"ParkingTransID-{TransID}")
                    ' The command holds only the procedure name and the BigInt parameter, and
                    ' GetDataSetFromCommand runs it. The Finally disposes the command even when
                    ' that call throws, and such an exception then goes to the outer Catch.
                    Dim da As SqlClient.SqlCommand = New SqlClient.SqlCommand("val.RetrieveTicketInformation")
                    da.CommandType = CommandType.StoredProcedure
                    da.Parameters.Clear()
                    da.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = TransID
                    Try
                        ds = GetDataSetFromCommand(da)
                    Finally
                        da.Dispose()
                    End Try
                    If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' Only the first row is converted and used; any extra rows the
                            ' procedure returns are ignored.
                            ticketInfo = ConnectionHelper.ConvertToList(Of TicketInformation)(ds.Tables(0)).Item(0)
                        Else
                            _log.Info("ds.Tables(0).Rows.Count = 0")
                        End If
                    Else
                        _log.Info("ds is nothing")
                    End If
                    ' A missing dataset and an empty table end the same way. The error is logged,
                    ' and the exception thrown here is logged again by the outer catch.
                    If ticketInfo Is Nothing Then
                        item = Nothing
                        _log.Error($"Unable to retrieve ticket information for ParkingTransID {TransID}. Method {NameOf(RetrieveTicketImages)}, ValetHandler.")
                        Throw New Exception($"Unable to retrieve ticket information for ParkingTransID {TransID}. Method {NameOf(RetrieveTicketImages)}, ValetHandler.")
                    End If
                Else
                    ticketInfo = pTicket
                End If
                ' ticketInfo is non-Nothing on both branches by this point, so these reads cannot
                ' hit a null ticket.
                sIDNumber = ticketInfo.TicketNumber
                _log.Info($"{NameOf(ticketInfo.TicketNumber)} = {sIDNumber}")
                ' The arrival time drives both the day folder and the time part of every file
                ' name, for entry and exit images alike.
                ArrivalDateTime = ticketInfo.ArrivalDateTime
                _log.Info($"{NameOf(ArrivalDateTime)} = {ArrivalDateTime}")
                Try
                    ' Keys are lowercased before the comparison, so any casing of
                    ' app_vehicleimagepath matches, and the first match wins. The call throws if
                    ' the list is Nothing, if no key matches or if a key is Nothing. The Catch
                    ' then falls back to the VehicleImagePath application setting, with an empty
                    ' default.
                    sImagesFolder = ConfigSystemList.Where(Function(c As ConfigSystemItem) c.ConfigKey.ToLower.Equals("app_vehicleimagepath")).ToList.Item(0).ConfigValue
                Catch ex As Exception
                    sImagesFolder = ConfigHandler.GetConfigValue(Of String)("VehicleImagePath", "")
                End Try
                ' If the fallback yields an empty string, the DirectoryInfo built below throws
                ' ArgumentException, and the outer Catch logs and rethrows it.
                _log.Info($"{NameOf(sImagesFolder)} = {sImagesFolder}")
                Dim config As List(Of ConfigSystemItem)
                ' With no list, the image keys come from GetImageConfig. With a list, only keys
                ' containing a lowercase "image" are kept; this filter is case-sensitive and also
                ' keeps a lowercase app_vehicleimagepath, which no Case below matches.
                If ConfigSystemList Is Nothing Then
                    _log.Info("config = Me.GetImageConfig()")
                    config = GetImageConfig()
                Else
                    _log.Info("config = ConfigSystemList.Where(Function(c As ConfigSystemItem) c.ConfigKey.Contains(""image"") = True).ToList")
                    config = ConfigSystemList.Where(Function(c As ConfigSystemItem) c.ConfigKey.Contains("image") = True).ToList
                End If
                ' Each recognised key copies its value onto one property, and a key listed twice
                ' leaves the later value. Keys not named in the Select Case are skipped, and a
                ' property whose key is absent keeps its initial value. The two licence plate keys
                ' use the images_ prefix, while all the others use image_.
                For i = 0 To config.Count - 1
                    Select Case config.Item(i).ConfigKey
                        ' The extension placed after the dot in every file name that is checked,
                        ' for example jpg.
                        Case "image_imageType"
                            item.ImageType = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ImageType)} = {item.ImageType}")
                        Case "images_entryLprLetter"
                            item.EntryLicensePlateLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryLicensePlateLetter)} = {item.EntryLicensePlateLetter}")
                        Case "image_entryDriverSideLetter"
                            item.EntryDriverSideLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryDriverSideLetter)} = {item.EntryDriverSideLetter}")
                        Case "image_entryDriverFrontLetter"
                            item.EntryDriverFrontLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryDriverFrontLetter)} = {item.EntryDriverFrontLetter}")
                        Case "image_entryPassengerFrontLetter"
                            item.EntryPassengerFrontLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryPassengerFrontLetter)} = {item.EntryPassengerFrontLetter}")
                        Case "image_entryPassengerSideLetter"
                            item.EntryPassengerSideLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryPassengerSideLetter)} = {item.EntryPassengerSideLetter}")
                        Case "image_entryPassengerRearLetter"
                            item.EntryPassengerRearLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryPassengerRearLetter)} = {item.EntryPassengerRearLetter}")
                        Case "image_entryDriverRearLetter"
                            item.EntryDriverRearLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryDriverRearLetter)} = {item.EntryDriverRearLetter}")
                        Case "image_entryHoodLetter"
                            item.EntryHoodLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryHoodLetter)} = {item.EntryHoodLetter}")
                        Case "image_entryRoofLetter"
                            item.EntryRoofLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.EntryRoofLetter)} = {item.EntryRoofLetter}")
                        Case "images_exitLprLetter"
                            item.ExitLicensePlateLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitLicensePlateLetter)} = {item.ExitLicensePlateLetter}")
                        Case "image_exitDriverSideLetter"
                            item.ExitDriverSideLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitDriverSideLetter)} = {item.ExitDriverSideLetter}")
                        Case "image_exitDriverFrontLetter"
                            item.ExitDriverFrontLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitDriverFrontLetter)} = {item.ExitDriverFrontLetter}")
                        Case "image_exitPassengerFrontLetter"
                            item.ExitPassengerFrontLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitPassengerFrontLetter)} = {item.ExitPassengerFrontLetter}")
                        Case "image_exitPassengerSideLetter"
                            item.ExitPassengerSideLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitPassengerSideLetter)} = {item.ExitPassengerSideLetter}")
                        Case "image_exitPassengerRearLetter"
                            item.ExitPassengerRearLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitPassengerRearLetter)} = {item.ExitPassengerRearLetter}")
                        Case "image_exitDriverRearLetter"
                            item.ExitDriverRearLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitDriverRearLetter)} = {item.ExitDriverRearLetter}")
                        Case "image_exitHoodLetter"
                            item.ExitHoodLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitHoodLetter)} = {item.ExitHoodLetter}")
                        Case "image_exitRoofLetter"
                            item.ExitRoofLetter = config.Item(i).ConfigValue
                            _log.Info($"images.{NameOf(item.ExitRoofLetter)} = {item.ExitRoofLetter}")
                    End Select
                Next
                ' For an arrival at 09:05, sArrivalTime is 0905 on a 24-hour clock.
                ' sImageSubfolder is the eight-digit year, month and day, so images sit in one
                ' folder per arrival day.
                sImageSubfolder = ArrivalDateTime.ToString("yyyyMMdd")
                _log.Info($"{NameOf(sImageSubfolder)} = {sImageSubfolder}")
                sArrivalTime = ArrivalDateTime.ToString("HHmm")
                _log.Info($"{NameOf(sArrivalTime)} = {sArrivalTime}")
                ' The ticket fields are copied whether or not any image is found, so even a result
                ' with no images identifies its ticket.
                item.TicketNumber = ticketInfo.TicketNumber
                item.ArrivalDateTime = ArrivalDateTime
                item.RetrievalDateTime = ticketInfo.RetrievalDateTime
                ' ImageFolder is the root joined to the day folder and passed through
                ' UtilsHandler.RemoveDoubleWhack. Every file name below starts from this value.
                item.ImageFolder = UtilsHandler.RemoveDoubleWhack($"{sImagesFolder}\{sImageSubfolder}")
                _log.Info($"images.{NameOf(item.ImageFolder)} = {item.ImageFolder}")
                ' Example: ticket A123 arriving at 09:05, with licence plate letter P and type
                ' jpg, gives ImageFolder\A123_0905P.jpg.
                Dim sImageFileName As String = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryLicensePlateLetter}.{item.ImageType}")
                _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                Dim rootExists As Boolean

                ' A root starting with http is not checked as a directory; rootExists stays False,
                ' but the combined test below lets it through. StartsWith is case-sensitive here,
                ' so a root starting with HTTP takes the directory branch instead.
                If sImagesFolder.StartsWith("http") = False Then
                    Dim RootDir As New DirectoryInfo(sImagesFolder)
                    _log.Info($"{NameOf(sImagesFolder)} = {sImagesFolder}")
                    rootExists = RootDir.Exists
                Else
                    rootExists = False
                End If

                ' When a local root is missing, no image is checked. The result then holds only
                ' the letters, image type, folder and ticket fields, and every URL property keeps
                ' its initial value.
                If rootExists = True Or sImagesFolder.StartsWith("http") Then
                    _log.Info("Root Exists")
                    ' Checks the licence plate name built above. A found file's full path or
                    ' address becomes the URL value.
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        item.EntryLicensePlateImageURL = sImageFileName
                    End If
                    ' Each remaining view builds its name the same way with its own letter. When
                    ' UtilsHandler.ImageExists confirms the file, the view stores that path as its
                    ' URL and sets bHasImages. If a letter is empty, the name has no suffix, so
                    ' several views can resolve to the same file.
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryDriverSideLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.EntryDriverSideImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryDriverFrontLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.EntryDriverFrontImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryPassengerFrontLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.EntryPassengerFrontImageURL = sImageFileName
                        bHasImages = True
                    End If

                    ' The passenger side, passenger rear, driver rear, hood and roof views repeat
                    ' the same pattern with their own entry letters.
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryPassengerSideLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.EntryPassengerSideImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryPassengerRearLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.EntryPassengerRearImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryDriverRearLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.EntryDriverRearImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryHoodLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.EntryHoodImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.EntryRoofLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.EntryRoofImageURL = sImageFileName
                        bHasImages = True
                    End If
                    ' Exit views reuse the arrival-based folder and HHmm time rather than the
                    ' retrieval time. Entry and exit images of one ticket therefore differ only by
                    ' their suffix letters.
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitLicensePlateLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitLicensePlateImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitDriverSideLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitDriverSideImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitDriverFrontLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitDriverFrontImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitPassengerFrontLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitPassengerFrontImageURL = sImageFileName
                        bHasImages = True
                    End If
                    ' The remaining exit views (passenger side, passenger rear, driver rear, hood
                    ' and roof) follow the same build, check and store sequence.
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitPassengerSideLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitPassengerSideImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitPassengerRearLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitPassengerRearImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitDriverRearLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitDriverRearImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitHoodLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitHoodImageURL = sImageFileName
                        bHasImages = True
                    End If
                    sImageFileName = UtilsHandler.RemoveDoubleWhack($"{item.ImageFolder}\{sIDNumber}_{sArrivalTime}{item.ExitRoofLetter}.{item.ImageType}")
                    _log.Info($"{NameOf(sImageFileName)} = {sImageFileName}")
                    If UtilsHandler.ImageExists(sImageFileName) = True Then
                        _log.Info($"{sImageFileName} = File Exists")
                        item.ExitRoofImageURL = sImageFileName
                        bHasImages = True
                    End If
                    ' ParkingTransID is copied only when at least one flagged image was found, so
                    ' a set value on the result marks that images exist; otherwise it keeps its
                    ' initial value.
                    If bHasImages Then
                        _log.Info("HasImages = True")
                        item.ParkingTransID = ticketInfo.ParkingTransID
                    End If
                Else
                    ' Nothing is checked, and the item returns with its folder and ticket fields
                    ' only.
                    _log.Info("Root doesn't exist")
                End If
            Catch ex As Exception
                ' Throw with no argument rethrows the same exception with its original stack
                ' trace, so callers see where the failure began.
                _log.Error($"An error ocurred on method {NameOf(RetrieveTicketImages)}, ValetHandler.", ex)
                item = Nothing
                Throw
            End Try
            ' This line is reached only on success, so the returned item is never Nothing.
            Return item
        End Function

    End Class

End Namespace
