' Hidden message window used by GNetPlus for two things. Every message it receives, including the
' WM_GNET_EVENT messages posted by PostCommEvent, is passed on through the WindowProc event, which
' moves port events onto this window's thread. It also turns port arrival and removal broadcasts
' into DeviceChange events, reading the port name out of the broadcast structure.
Option Explicit On 
Option Strict On


Partial Public Class GNetPlus
    Private Class clsWinMsg
        Inherits Microsoft.WindowsCE.Forms.MessageWindow

        Public Const WM_USER As Integer = &H400
        ''' <summary>
        ''' Private message number; PostCommEvent posts it, and the owner's WindowProc handler
        ''' recognises it.
        ''' </summary>
        Public Const WM_GNET_EVENT As Integer = WM_USER + 1

        Private Const WM_DEVICECHANGE As Integer = &H219
        Private Const DBT_DEVTYP_OEM As Integer = 0
        Private Const DBT_DEVTYP_DEVNODE As Integer = &H1
        Private Const DBT_DEVTYP_VOLUME As Integer = &H2
        Private Const DBT_DEVTYP_PORT As Integer = &H3
        Private Const DBT_DEVTYP_NET As Integer = &H4

        ''' <summary>
        ''' Three Integer header fields followed by the name, read as separate Char fields, so at
        ''' most seven characters (enough for "COM12:") are recovered.
        ''' </summary>
        Private Structure DEV_BROADCAST_PORT
            Public DBCP_Size As Integer
            Public DBCP_DeviceType As Integer
            Public DBCP_Reserved As Integer
            Public DBCP_Name As Char
            Public DBCP_Name2 As Char
            Public DBCP_Name3 As Char
            Public DBCP_Name4 As Char
            Public DBCP_Name5 As Char
            Public DBCP_Name6 As Char
            Public DBCP_Name7 As Char
        End Structure

        Private Const DBT_DEVICEARRIVAL As Integer = &H8000 'A device or piece of media has been inserted and is now available.
        Private Const DBT_DEVICEQUERYREMOVE As Integer = &H8001 ' Permission is requested to remove a device or piece of media. Any application can deny this request and cancel the removal.
        Private Const DBT_DEVICEQUERYREMOVEFAILED As Integer = &H8002 ' A request to remove a device or piece of media has been cancelled.  
        Private Const DBT_DEVICEREMOVEPENDING As Integer = &H8003 ' A device or piece of media is about to be removed. Cannot be denied.
        Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004 ' A device or piece of media has been removed.
        Private Const DBT_DEVICETYPESPECIFIC As Integer = &H8005 ' type specifc

        ''' <summary>
        ''' Only the two actions this window forwards.
        ''' </summary>
        Public Enum DeviceChangeConstants
            DBT_DEVICEARRIVAL = &H8000
            DBT_DEVICEREMOVECOMPLETE = &H8004
        End Enum
        Public Event DeviceChange(ByVal szDevice As String, ByVal iAction As DeviceChangeConstants)

        Public Event WindowProc(ByRef oMsg As Microsoft.WindowsCE.Forms.Message)
        Protected Overrides Sub WndProc(ByRef oMsg As Microsoft.WindowsCE.Forms.Message)
            Dim szDevice As String
            Dim uDevBroadcast As DEV_BROADCAST_PORT
            Dim cCurChar As Char
            Dim i As Integer

            Select Case oMsg.Msg
                Case WM_DEVICECHANGE
                    Select Case oMsg.WParam.ToInt32
                        ' Only arrival and completed removal are translated; every other
                        ' device-change notice is just passed on.
                        Case DBT_DEVICEARRIVAL, DBT_DEVICEREMOVECOMPLETE
                            uDevBroadcast = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(oMsg.LParam, GetType(DEV_BROADCAST_PORT)), DEV_BROADCAST_PORT)
                            If uDevBroadcast.DBCP_DeviceType = DBT_DEVTYP_PORT Then
                                ' Name characters are read in order and stop at a NUL, after the
                                ' seventh character, or at the limit derived from the structure
                                ' size.
                                If uDevBroadcast.DBCP_Size > 14 Then
                                    For i = 1 To 7
                                        If 11 + i >= uDevBroadcast.DBCP_Size Then Exit For
                                        cCurChar = CChar(Choose(i, uDevBroadcast.DBCP_Name, uDevBroadcast.DBCP_Name2, uDevBroadcast.DBCP_Name3, uDevBroadcast.DBCP_Name4, uDevBroadcast.DBCP_Name5, uDevBroadcast.DBCP_Name6, uDevBroadcast.DBCP_Name7))
                                        If cCurChar = Chr(0) Then Exit For
                                        szDevice &= cCurChar
                                    Next
                                End If

                                If oMsg.WParam.ToInt32 = DBT_DEVICEARRIVAL Then
                                    RaiseEvent DeviceChange(szDevice, DeviceChangeConstants.DBT_DEVICEARRIVAL)
                                Else
                                    RaiseEvent DeviceChange(szDevice, DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE)
                                End If
                            End If
                    End Select

            End Select

            ' Raised for every message, including device changes; the owner acts only on
            ' WM_GNET_EVENT.
            RaiseEvent WindowProc(oMsg)

            ' The private event message is not passed to the base window procedure.
            If oMsg.Msg <> Me.WM_GNET_EVENT Then
                MyBase.WndProc(oMsg)
            End If
        End Sub
    End Class

End Class
