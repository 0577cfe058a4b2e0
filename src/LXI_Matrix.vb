' Drives a network-attached switching matrix through the Picmlx and Piplx interop modules. Connect
' must run first. It fills session from the host and port given to the constructor, then opens a
' card on that session and stores its number in cardnum. Reset, Set_Bit and Set_Corsspoint all
' address that session and card pair. They turn any nonzero return code into an exception.
Imports System


Imports Pickering.Picmlx.Interop
Imports Pickering.Piplx.Interop


Public Class LXI_Matrix
    Inherits cls_matrix

    Private Port As Integer
    Private Ip As String
    Private session As Integer
    Private cardnum As Integer


    ''' <summary>
    ''' The comparison ignores case, so "lxi_matrix" and "LXI_MATRIX" both return True.
    ''' </summary>
    Public Shared Function isType(ByVal type As String) As Boolean
        If String.Compare(type, "LXI_Matrix", True) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Sub New(ByVal IP_Adresse As String, ByVal Port As Integer)
        Me.Port = Port
        Me.Ip = IP_Adresse
    End Sub

    Public Overrides Sub Connect()
        Dim ret As Integer

        Try
            ' A nonzero return code means no session was created. The card is opened only after
            ' this succeeds, because OpenSpecifiedCard takes the session filled here.
            ret = PicmlxModule.Connect(0, Me.Ip, Me.Port, 2000, Me.session)
            If ret <> 0 Then
                Throw New Exception("Konnte LXI-Matrix nicht verbinden")
            End If

            ret = PiplxModule.OpenSpecifiedCard(Me.session, 0, 5, Me.cardnum)
            If ret <> 0 Then
                Throw New Exception("Konnte LXI-MatrixCard nicht öffnen")
            End If

        Catch ex As Exception
            ' The two exceptions thrown above are caught here as well. Callers therefore see
            ' "Matrix Socket fehler: " followed by either of those messages or by the interop
            ' library's own message.
            Throw New Exception("Matrix Socket fehler: " & ex.Message)
        End Try

    End Sub


    Public Overrides Sub Disconnect()
        PicmlxModule.Disconnect(Me.session)
    End Sub

    Public Overrides Function isAktiv() As Boolean
        Try
            PiplxModule.GetVersion()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    Public Overrides Sub Reset()

        Dim comd As Integer = PiplxModule.ClearCard(Me.session, Me.cardnum)
        If comd <> 0 Then
            Throw New Exception("Konnte LXI-Matrix nicht Reseten")
        End If

    End Sub

    Public Overrides Sub Identifikation(ByRef Info As String)
        Info = PicmlxModule.GetVersion()
    End Sub

    Public Overrides Sub Set_Bit(bit As Integer, ein As Boolean)
        Dim comd As Integer
        If ein = True Then
            ' ein = True sends 1 as the last argument and False sends 0. All other arguments are
            ' the same in both branches.
            comd = PiplxModule.OpBit(Me.session, Me.cardnum, 1, bit, 1)
        Else
            comd = PiplxModule.OpBit(Me.session, Me.cardnum, 1, bit, 0)
        End If

        If comd <> 0 Then
            Throw New Exception("Konnte LXI-Matrix_Bit nicht setzen")
        End If
    End Sub
    Public Overrides Sub Set_Corsspoint(x As Integer, y As Integer, ein As Boolean)
        Dim comd As Integer
        If ein = True Then
            ' This follows the same pattern as Set_Bit. x and y pass through unchanged, and only
            ' the last argument follows ein.
            comd = PiplxModule.OpCrosspoint(Me.session, Me.cardnum, 1, x, y, 1)
        Else
            comd = PiplxModule.OpCrosspoint(Me.session, Me.cardnum, 1, x, y, 0)
        End If
        If comd <> 0 Then
            Throw New Exception("Konnte LXI-Matrix_Bit nicht setzen")
        End If
    End Sub

End Class
