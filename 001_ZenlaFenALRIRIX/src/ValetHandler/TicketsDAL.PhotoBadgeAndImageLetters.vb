' Builds a TicketImageInformation that pairs the configured per-view file letters with the photos
' found on disk for one employee number and time. The photo lookup first finds a base image
' folder, from a supplied config list or from the app configuration. It then reads the image type
' and the eighteen entry and exit letters from the image settings. Finally it probes one file per
' letter under a date-named subfolder and records only the files that exist. The letter lookup
' reads the same letter keys from GetImageConfig alone, without building a folder or checking any
' file.
Imports System.IO
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler
  Partial Public Class TicketsDAL
    Inherits GenericDALv2(Of TicketInformation)

    ''' <summary>
    '''   Retrieve the images that correspond to a specific Employee Number and Date from the image folder.
    ''' </summary>
    ''' <param name="EmployeeNumber">Employee number used in the image file names.</param>
    ''' <param name="DateTime">Date and time used for the image folder and file names.</param>
    ''' <returns>Valet Image Information in TicketImageInformation Object</returns>
    Public Function RetrievePhotoBagdeImages(EmployeeNumber As String, DateTime As DateTime, Optional ConfigSystemList As List(Of ConfigSystemItem) = Nothing) As TicketImageInformation

      ' The object is filled in order: letters and type from configuration first, then folder,
      ' ticket fields and image paths, because every probed file name is built from those letters
      ' and that type.
      Dim ts As New TicketImageInformation

      Try

        Dim imagePath As String
        ' This lookup throws when the list is Nothing, and also when no key equals
        ' app_vehicleimagepath in any letter case, since indexing an empty result with (0) throws.
        ' Either way the catch below takes over.
        Try
          imagePath = ConfigSystemList.Where(Function(c) c.ConfigKey.ToLower.Equals("app_vehicleimagepath")).ToList()(0).ConfigValue
        Catch ex As Exception
          ' Any exception from the list lookup lands here, not only a missing key, and the base
          ' path then comes from the VehicleImagePath setting through ConfigHandler.
          imagePath = ConfigHandler.GetConfigValue(Of String)("VehicleImagePath", "")
        End Try

        ' With no list supplied, the image settings come from GetImageConfig. Otherwise the
        ' supplied list is filtered to keys containing "image", a case-sensitive test that also
        ' keeps the images_ licence plate keys, so a caller's list must carry these settings
        ' itself.
        Dim image_ConfigSystemList = If(ConfigSystemList Is Nothing, GetImageConfig(), ConfigSystemList.Where(Function(c) c.ConfigKey.Contains("image")).ToList)

        ' Keys are matched exactly and unknown keys are skipped. If a key appears twice, the later
        ' entry wins, because each match overwrites the field.
        For ndx = 0 To image_ConfigSystemList.Count - 1

          Select Case image_ConfigSystemList(ndx).ConfigKey

            Case "image_imageType"
              ts.ImageType = image_ConfigSystemList(ndx).ConfigValue
            ' The licence plate keys use the images_ prefix while the other views use image_, and
            ' a config entry is picked up only under these exact spellings.
            Case "images_entryLprLetter"
              ts.EntryLicensePlateLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryDriverSideLetter"
              ts.EntryDriverSideLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryDriverFrontLetter"
              ts.EntryDriverFrontLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryPassengerFrontLetter"
              ts.EntryPassengerFrontLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryPassengerSideLetter"
              ts.EntryPassengerSideLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryPassengerRearLetter"
              ts.EntryPassengerRearLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryDriverRearLetter"
              ts.EntryDriverRearLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryHoodLetter"
              ts.EntryHoodLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryRoofLetter"
              ts.EntryRoofLetter = image_ConfigSystemList(ndx).ConfigValue

            Case "images_exitLprLetter"
              ts.ExitLicensePlateLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitDriverSideLetter"
              ts.ExitDriverSideLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitDriverFrontLetter"
              ts.ExitDriverFrontLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitPassengerFrontLetter"
              ts.ExitPassengerFrontLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitPassengerSideLetter"
              ts.ExitPassengerSideLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitPassengerRearLetter"
              ts.ExitPassengerRearLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitDriverRearLetter"
              ts.ExitDriverRearLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitHoodLetter"
              ts.ExitHoodLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitRoofLetter"
              ts.ExitRoofLetter = image_ConfigSystemList(ndx).ConfigValue

          End Select

        Next

        ' Folder and file names use the date as yyyyMMdd and the time as HHmm in 24-hour form, so
        ' an arrival at 09:30 gives the time part 0930. Seconds are dropped, so any time within
        ' the same minute maps to the same names.
        Dim ArrivalDateString = DateTime.ToString("yyyyMMdd")
        Dim ArrivalTimeString = DateTime.ToString("HHmm")

        ' TicketNumber carries the employee number here, so the returned object identifies its
        ' photos by employee.
        ts.TicketNumber = EmployeeNumber
        ts.ArrivalDateTime = DateTime

        ' Images sit in one subfolder per day under the base path. The joined path goes through
        ' UtilsHandler.RemoveDoubleWhack, as does every file name below.
        ts.ImageFolder = UtilsHandler.RemoveDoubleWhack(imagePath & "\" & ArrivalDateString)

        Dim imageFileName As String

        ' Each view is probed as folder\Employee_HHmmLetter.Type; for employee E17 at 09:30 with
        ' letter A and type jpg the name is E17_0930A.jpg. A letter never set stays Nothing and &
        ' joins it as no text, so all unset views probe the same name.
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryLicensePlateLetter & "." & ts.ImageType)
        ' Only views whose file exists get an ImageURL, and the others keep their default. The
        ' stored value is the local file path built above.
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryLicensePlateImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryDriverSideLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryDriverSideImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryDriverFrontLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryDriverFrontImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryPassengerFrontLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryPassengerFrontImageURL = imageFileName

        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryPassengerSideLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryPassengerSideImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryPassengerRearLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryPassengerRearImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryDriverRearLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryDriverRearImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryHoodLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryHoodImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.EntryRoofLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.EntryRoofImageURL = imageFileName

        ' Exit views follow the same pattern in the same folder, with the same employee and
        ' minute, so only the letter separates an exit photo from an entry photo.
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitLicensePlateLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitLicensePlateImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitDriverSideLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitDriverSideImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitDriverFrontLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitDriverFrontImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitPassengerFrontLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitPassengerFrontImageURL = imageFileName

        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitPassengerSideLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitPassengerSideImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitPassengerRearLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitPassengerRearImageURL = imageFileName

        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitDriverRearLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitDriverRearImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitHoodLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitHoodImageURL = imageFileName
        imageFileName = UtilsHandler.RemoveDoubleWhack(ts.ImageFolder & "\" & EmployeeNumber & "_" & ArrivalTimeString & ts.ExitRoofLetter & "." & ts.ImageType)
        If UtilsHandler.ImageExists(imageFileName) Then ts.ExitRoofImageURL = imageFileName

      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketImages"), ex)
        ts = Nothing
        ' The exception is rethrown after logging, so the caller gets the exception instead of a
        ' partly filled object.
        Throw
      End Try

      Return ts

    End Function

    ''' <summary>
    '''   Retrieve the image file letters from the image configuration.
    ''' </summary>
    ''' <returns>Image letters in TicketImageInformation Object</returns>
    Public Function RetrieveImagesLetters() As TicketImageInformation

      ' Folder, ticket fields and image paths are left at their defaults, so the result carries
      ' only the letters.
      Dim ts As New TicketImageInformation

      ' As in the photo lookup, errors here are logged and rethrown, so the caller gets an
      ' exception rather than a partial set of letters. ImageType is not read here.
      Try

        ' Unlike the photo lookup, this method takes no caller list and applies no "image" filter.
        ' Unrelated settings are ignored only because the keys below must match exactly.
        Dim image_ConfigSystemList As List(Of ConfigSystemItem) = GetImageConfig()

        For ndx = 0 To image_ConfigSystemList.Count - 1

          ' The keys and their spellings mirror the photo lookup's Select Case. Adding a view
          ' means adding its key in both methods and its property on TicketImageInformation.
          Select Case image_ConfigSystemList(ndx).ConfigKey

            Case "images_entryLprLetter"
              ts.EntryLicensePlateLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryDriverSideLetter"
              ts.EntryDriverSideLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryDriverFrontLetter"
              ts.EntryDriverFrontLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryPassengerFrontLetter"
              ts.EntryPassengerFrontLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryPassengerSideLetter"
              ts.EntryPassengerSideLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryPassengerRearLetter"
              ts.EntryPassengerRearLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryDriverRearLetter"
              ts.EntryDriverRearLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryHoodLetter"
              ts.EntryHoodLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_entryRoofLetter"
              ts.EntryRoofLetter = image_ConfigSystemList(ndx).ConfigValue

            Case "images_exitLprLetter"
              ts.ExitLicensePlateLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitDriverSideLetter"
              ts.ExitDriverSideLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitDriverFrontLetter"
              ts.ExitDriverFrontLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitPassengerFrontLetter"
              ts.ExitPassengerFrontLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitPassengerSideLetter"
              ts.ExitPassengerSideLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitPassengerRearLetter"
              ts.ExitPassengerRearLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitDriverRearLetter"
              ts.ExitDriverRearLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitHoodLetter"
              ts.ExitHoodLetter = image_ConfigSystemList(ndx).ConfigValue
            Case "image_exitRoofLetter"
              ts.ExitRoofLetter = image_ConfigSystemList(ndx).ConfigValue

          End Select

        Next

      Catch ex As Exception
        ' The error is logged under this method's name and rethrown with Throw, which keeps the
        ' original stack trace.
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveImagesLetters"), ex)
        Throw
      End Try

      ' This line is reached only when the loop finishes, so the returned object holds every known
      ' letter key that GetImageConfig supplied.
      Return ts

    End Function
  End Class
End Namespace
