' Stores and fetches audio recordings tied to parking transactions through val stored procedures,
' using the inherited GenericDALv2 helpers to run each command. The insert reports success only
' when the procedure returns "1" and turns errors into False, while both reads log and rethrow.
Option Strict On

Imports System.Data.SqlClient
Imports CommonUtilities
Imports System.Text
Imports ZenlaFen.BRAMEVEX_Objects
Imports ZenlaFen.ALRIRIX.DALCollection
Imports ZenlaFen.BRAMEVEX_Utilities

Namespace ValetHandler

    Public Class AudioDAL
        Inherits GenericDALv2(Of Audio)

        ''' <summary>
        ''' Sends the audio as SqlDbType.Text together with the transaction ID. A result of "1"
        ''' gives True, and any other result or an exception gives False.
        ''' </summary>
        Public Function InsertAudio(Audio As Audio) As Boolean
            Dim returnValue As Boolean = False
            Dim con As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim s As New StringBuilder

            Try

                cmd = New SqlCommand("val.InsertAudioFromValetApp")
                cmd.CommandType = System.Data.CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@Audio", SqlDbType.Text).Value = Audio.Audio
                cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = Audio.ParkingTransID
                If GetValueFromCommand(cmd) = "1" Then
                    returnValue = True
                Else
                    returnValue = False
                End If

            Catch ex As Exception
                _log.Error($"An error ocurred on method {"InsertAudio"}, ValetHandler.", ex)
                returnValue = False
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return returnValue

        End Function

        ''' <summary>
        ''' Takes an Integer ID but sends it as BigInt to val.RetrieveAudioForValetApp, returning
        ''' the rows as a list of Audio.
        ''' </summary>
        Public Function RetrieveAudioByPTID(ParkingTransID As Integer) As List(Of Audio)

            Dim cmd As SqlCommand

            Try
                cmd = New SqlCommand("val.RetrieveAudioForValetApp")
                cmd.CommandType = System.Data.CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = ParkingTransID
                Return GetListFromCommand(Of Audio)(cmd)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {"RetrieveAudioByPTID"}, ValetHandler.",
                           ex)
                ' Rethrown after logging, so read failures reach the caller rather than coming
                ' back as Nothing, as they do in the alert reads.
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
        End Function

        Public Function RetrieveAudioByAudioID(AudioID As Integer) As Audio

            Dim cmd As SqlCommand = Nothing

            Try
                cmd = New SqlCommand("val.RetrieveAudioForValetApp")
                cmd.CommandType = System.Data.CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@AudioID", AudioID))

                Return GetItemFromCommand(Of Audio)(cmd)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {"RetrieveAudioByAudioID"}, ValetHandler.",
                           ex)
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
        End Function


    End Class
End Namespace
