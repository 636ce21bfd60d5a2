' Stores and reads vehicle images linked to a parking transaction. Both read methods call the same
' stored procedure and differ only in whether they filter by transaction or by image ID, and
' GenericDALv2 helpers map the rows to VehicleImage objects. The insert method swallows errors and
' signals failure by returning 0, while the read methods log errors and rethrow them.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports System.Data.SqlClient
Namespace ValetHandler
Public Class ImagesDAL
    Inherits GenericDALv2(Of VehicleImage)
    Public Function InsertImage(ByVal Image As VehicleImage) As Integer
        Dim Identity As Integer = 0
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = New SqlCommand("val.InsertImageFromValetApp")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@ImageName", SqlDbType.Text).Value = Image.ImageName
            cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = Image.ParkingTransID
            cmd.Parameters.Add("@IsMain", SqlDbType.Bit).Value = Image.IsMain
            cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            If GetValueFromCommand(cmd) > 0 Then
                Identity = CInt(cmd.Parameters("@Identity").Value)
            Else
                Identity = 0
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "InsertImage"), ex)
            Identity = 0
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try
        Return Identity
    End Function
    ''' <summary>
    ''' The ParkingTransID argument is an Integer but is sent as BigInt. A caller-supplied
    ''' connection is attached to the command but not closed here, because disposing the command
    ''' does not close its connection, so the caller keeps ownership of it.
    ''' </summary>
    Public Function RetrieveImagesByPTID(ByVal ParkingTransID As Integer, Optional ByVal conn As SqlClient.SqlConnection = Nothing) As List(Of VehicleImage)
        Dim _Result As List(Of VehicleImage)
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = New SqlCommand("val.RetrieveImagesForValetApp")
            If Not conn Is Nothing Then
                cmd.Connection = conn
            End If
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = ParkingTransID
            _Result = GetListFromCommand(Of VehicleImage)(cmd)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveImagesByPTID"), ex)
            _Result = Nothing
            Throw
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try
        Return _Result
    End Function
    Public Function RetrieveImageByImageID(ByVal ImageID As Integer) As VehicleImage
        Dim _Result As VehicleImage
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = New SqlCommand("val.RetrieveImagesForValetApp")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@ImageID", ImageID))
            _Result = GetItemFromCommand(Of VehicleImage)(cmd)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveImageByImageID"), ex)
            _Result = Nothing
            Throw
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try
        Return _Result
    End Function
End Class
End Namespace
