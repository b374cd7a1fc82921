' Lists the device's network adapters through the IP Helper GetAdaptersInfo call, and reads or
' sets each adapter's power state through the coredll device power functions. The shared
' GetAdaptersInfo fills one unmanaged buffer and returns its first record as an IP_ADAPTER_INFO.
' Callers walk the records through oNext, call GetPowerState or SetPowerState on each, and then
' call FreeBuffer on the first record. Every record and every IP_ADDR_STRING reads straight from
' that buffer, so FreeBuffer must come after the last read. clsAdapterState holds what
' GetAdaptersState reads, so the same array can later be handed back to SetAdaptersState to
' restore those states.
Imports System.Runtime.InteropServices
Imports OpenNETCF
Imports OpenNETCF.Runtime.InteropServices
Imports OpenNETCF.Win32

Public Class clsNetworkAdapters

    ''' <summary>
    ''' These values go unchanged to GetDevicePower, SetDevicePower and DevicePowerNotify, so their
    ''' numbers must stay as they are.
    ''' </summary>
    Public Enum iPowerState
        PwrDeviceUnspecified = -1
        PwrFullPowerOn = 0
        PwrLowerPowerOn = 1
        PwrStandby = 2
        PwrSleep = 3
        PwrPowerOff = 4
        PwrDeviceMaximum = 5
    End Enum

    ' Smaller value is Lower => 0 is full Power => Sleep is Lower
    Private Const ERROR_BUFFER_OVERFLOW As Integer = 111
    ''' <summary>
    ''' These three lengths also fix the offsets used below: the name is read from offset 8 for 260
    ''' bytes, so the description starts at 268; it is 132 bytes long, so the address length starts
    ''' at 400.
    ''' </summary>
    Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 260
    Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8
    Private Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 132
    ''' <summary>
    ''' Flag for the power functions: their first argument is a device name.
    ''' </summary>
    Private Const POWER_NAME As Integer = 1
    Private Const POWER_FORCE As Integer = 4096
    Private Const ERROR_SUCCESS As Integer = 0

    ''' <summary>
    ''' Raw import, reached through the overload that takes a pointer and a length; the
    ''' parameterless shared function below wraps it.
    ''' </summary>
    Private Declare Function GetAdaptersInfo Lib "Iphlpapi" ( _
            ByVal pAdapterInfo As IntPtr, _
            ByRef pOutBufLen As Integer) As Integer

    Private Declare Function DevicePowerNotify Lib "coredll.dll" Alias "DevicePowerNotify" ( _
        ByVal szName As String, _
        ByVal iState As iPowerState, _
        ByVal iFlags As Integer) As Integer

    Private Declare Function SetDevicePower Lib "coredll.dll" Alias "SetDevicePower" ( _
        ByVal szName As String, _
        ByVal iDeviceFlags As Integer, _
        ByVal iState As iPowerState) As Integer

    Private Declare Function GetDevicePower Lib "coredll.dll" Alias "GetDevicePower" ( _
        ByVal szName As String, _
        ByVal iDeviceFlags As Integer, _
        ByRef iState As iPowerState) As Integer

    ''' <summary>
    ''' Uses two calls: the first, with a null buffer and a length of 0, only learns the size, and
    ''' the second fills the buffer. Any other result from the first call returns Nothing. The
    ''' caller owns the buffer and must call FreeBuffer on the returned record.
    ''' </summary>
    Public Shared Function GetAdaptersInfo() As IP_ADAPTER_INFO
        Dim pBuffer As IntPtr = IntPtr.Zero
        Dim objRes As IP_ADAPTER_INFO = Nothing
        Dim iLen As Integer = 0

        If GetAdaptersInfo(IntPtr.Zero, iLen) = ERROR_BUFFER_OVERFLOW Then
            pBuffer = MarshalEx.AllocHGlobal(iLen)

            GetAdaptersInfo(pBuffer, iLen)

            objRes = New IP_ADAPTER_INFO(pBuffer)

        End If

        Return objRes

    End Function

    ''' <summary>
    ''' Adapters whose power state cannot be read are left out. When none is readable, the result is
    ''' Nothing rather than an empty array.
    ''' </summary>
    Public Shared Function GetAdaptersState() As clsAdapterState()
        Dim colStates As New Collection
        Dim i As Integer
        Dim oState As iPowerState
        Dim oAdaptersState As clsAdapterState()
        Dim colAdapters As IP_ADAPTER_INFO
        Dim oNextAdapter As IP_ADAPTER_INFO

        oAdaptersState = Nothing

        colAdapters = GetAdaptersInfo()

        oNextAdapter = colAdapters
        Do While Not oNextAdapter Is Nothing
            With oNextAdapter

                If .GetPowerState(oState) Then
                    colStates.Add(New clsAdapterState(.szAdapterName, .szAdapterFullName, oState))
                End If

            End With
            oNextAdapter = oNextAdapter.oNext
        Loop
        ' Freed only after the walk, because each oNext still reads from this buffer.
        If Not colAdapters Is Nothing Then colAdapters.FreeBuffer()

        If colStates.Count > 0 Then
            ReDim oAdaptersState(colStates.Count - 1)
            ' The Collection is indexed from 1 and the array from 0, hence i - 1.
            For i = 1 To colStates.Count
                oAdaptersState(i - 1) = colStates(i)
            Next
        End If

        Return oAdaptersState

    End Function

    ''' <summary>
    ''' Each present adapter gets the state of the first entry that has the same short name and a
    ''' different state. The result is the last GetPowerState or SetPowerState outcome. For example,
    ''' if the first adapter is set and the second adapter's state cannot be read, the result is
    ''' False even though a change was made. With no adapters, or with a null or empty array, the
    ''' result is False.
    ''' </summary>
    Public Shared Function SetAdaptersState(ByRef oAdapterState() As clsAdapterState) As Boolean
        Dim bRet As Boolean = False
        Dim i As Integer
        Dim oState As iPowerState
        Dim colAdapters As IP_ADAPTER_INFO
        Dim oNextAdapter As IP_ADAPTER_INFO

        If oAdapterState Is Nothing OrElse oAdapterState.Length <= 0 Then Return bRet

        colAdapters = GetAdaptersInfo()

        oNextAdapter = colAdapters
        Do While Not oNextAdapter Is Nothing
            With oNextAdapter

                bRet = .GetPowerState(oState)

                If bRet Then
                    For i = 0 To UBound(oAdapterState)
                        ' Entries whose state already matches are passed over, so nothing is set
                        ' for them. Exit For stops after the first entry that is applied.
                        If oAdapterState(i).szAdapterName = .szAdapterName AndAlso _
                        Not (oState = oAdapterState(i).iState) Then
                            bRet = .SetPowerState(oAdapterState(i).iState)
                            ' Leaving the loop early still reaches FreeBuffer below.
                            If Not bRet Then Exit Do
                            Exit For
                        End If
                    Next
                End If

            End With
            oNextAdapter = oNextAdapter.oNext
        Loop
        If Not colAdapters Is Nothing Then colAdapters.FreeBuffer()

        Return bRet

    End Function

    ''' <summary>
    ''' Returns True at the first Ethernet-type adapter with a readable state other than PwrSleep or
    ''' PwrPowerOff. This counts PwrDeviceUnspecified and PwrStandby as on, unlike
    ''' IsAdaptersPowerOn, which counts Unspecified as off.
    ''' </summary>
    Public Shared Function IsWiFiAdapterPowerOn() As Boolean
        Dim bRet As Boolean = False
        Dim oState As iPowerState

        Dim colAdapters As IP_ADAPTER_INFO
        Dim oNextAdapter As IP_ADAPTER_INFO

        colAdapters = GetAdaptersInfo()
        oNextAdapter = colAdapters

        Do While Not oNextAdapter Is Nothing

            With oNextAdapter
                If .GetPowerState(oState) Then
                    If .iType = IP_ADAPTER_INFO.iIP_AdapterTypeConstants.MIB_IF_TYPE_ETHERNET Then
                        Select Case oState
                            Case iPowerState.PwrSleep, iPowerState.PwrPowerOff
                                bRet = False
                            Case Else
                                bRet = True
                                Exit Do
                        End Select
                    End If
                End If
            End With

            oNextAdapter = oNextAdapter.oNext
        Loop
        If Not colAdapters Is Nothing Then colAdapters.FreeBuffer()

        Return bRet

    End Function

    ''' <summary>
    ''' Powers off each Ethernet-type adapter that is not already off, stopping at the first
    ''' failure. If every adapter is already off, or none can be read, nothing is set and the result
    ''' stays False.
    ''' </summary>
    Public Shared Function TrunOffWiFiAdapters() As Boolean
        Dim bRet As Boolean = False
        Dim oState As iPowerState

        Dim colAdapters As IP_ADAPTER_INFO
        Dim oNextAdapter As IP_ADAPTER_INFO

        colAdapters = GetAdaptersInfo()
        oNextAdapter = colAdapters

        Do While Not oNextAdapter Is Nothing
            With oNextAdapter

                If .GetPowerState(oState) AndAlso _
                .iType = IP_ADAPTER_INFO.iIP_AdapterTypeConstants.MIB_IF_TYPE_ETHERNET AndAlso _
                Not (oState = iPowerState.PwrPowerOff) Then
                    bRet = .SetPowerState(iPowerState.PwrPowerOff)
                    If Not bRet Then Exit Do
                End If

            End With
            oNextAdapter = oNextAdapter.oNext
        Loop
        If Not colAdapters Is Nothing Then colAdapters.FreeBuffer()

        Return bRet

    End Function

    ''' <summary>
    ''' Read-only view of one native IP_ADDR_STRING record: a 4-byte Next pointer at offset 0, a
    ''' 16-byte address string at 4, a 16-byte mask at 20, and a context at 36. The record is 40
    ''' bytes in all.
    ''' </summary>
    Public Class IP_ADDR_STRING

#Region " Variables "

        Private m_pBuffer As IntPtr

#End Region

#Region " Private Methods "

        Private Function PtrToString(ByRef pData As IntPtr, ByVal iMaxLength As Integer) As String
            Dim szRet As String = Nothing
            Dim bBuff() As Byte
            Dim i As Integer
            Dim iTextLen As Integer

            If Not IntPtr.Zero.Equals(pData) Then

                ReDim bBuff(iMaxLength - 1)
                Marshal.Copy(pData, bBuff, 0, iMaxLength)

                For i = 0 To iMaxLength - 1
                    If bBuff(i) = 0 Then
                        iTextLen = i
                        Exit For
                    End If
                Next
                szRet = System.Text.Encoding.ASCII.GetString(bBuff, 0, iTextLen)

            End If
            Return szRet

        End Function

        ''' <summary>
        ''' The offset is added to the pointer's 32-bit value.
        ''' </summary>
        Private Function PtrToString(ByRef pData As IntPtr, ByVal iOffset As Integer, ByVal iMaxLength As Integer) As String

            Return PtrToString(New IntPtr(pData.ToInt32 + iOffset), iMaxLength)

        End Function

#End Region

#Region " Next Services "

        ''' <summary>
        ''' A Next pointer of zero ends the chain and gives Nothing.
        ''' </summary>
        Public ReadOnly Property oNext() As IP_ADDR_STRING
            Get
                Dim oRet As IP_ADDR_STRING = Nothing
                Dim pBuffer As IntPtr = New IntPtr(Marshal.ReadInt32(m_pBuffer, 0))

                If Not IntPtr.Zero.Equals(pBuffer) Then
                    oRet = New IP_ADDR_STRING(pBuffer)
                End If

                Return oRet
            End Get
        End Property

#End Region

#Region " Properties "

        Public ReadOnly Property szIpAddress() As String
            Get
                Return PtrToString(m_pBuffer, 4, 16)
            End Get
        End Property

        Public ReadOnly Property szIpMask() As String
            Get
                Return PtrToString(m_pBuffer, 20, 16)
            End Get
        End Property

        Public ReadOnly Property iContext() As Integer
            Get
                Return Marshal.ReadInt32(m_pBuffer, 36)
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Keeps only the address; the memory belongs to the buffer freed through the adapter
        ''' list's first record.
        ''' </summary>
        Public Sub New(ByRef pBuffer As IntPtr)
            m_pBuffer = pBuffer
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only view of one native adapter record. Every property reads at a fixed offset, so
    ''' these offsets must follow the native layout.
    ''' </summary>
    Public Class IP_ADAPTER_INFO

        Public Enum iIP_AdapterTypeConstants

            MIB_IF_TYPE_OTHER = 1
            MIB_IF_TYPE_ETHERNET = 6
            MIB_IF_TYPE_TOKENRING = 9
            MIB_IF_TYPE_FDDI = 15
            MIB_IF_TYPE_PPP = 23
            MIB_IF_TYPE_LOOPBACK = 24
            MIB_IF_TYPE_SLIP = 28

        End Enum

#Region " Variables "

        Private m_pBuffer As IntPtr = IntPtr.Zero
        ''' <summary>
        ''' False only for the record built from GetAdaptersInfo's pointer, which owns the buffer;
        ''' records reached through oNext are True.
        ''' </summary>
        Private m_bIsNext As Boolean = False

#End Region

#Region " Next Services "

        Public ReadOnly Property oNext() As IP_ADAPTER_INFO
            Get
                Dim oRet As IP_ADAPTER_INFO = Nothing
                ' The Next pointer is read as an Integer so that the Integer constructor is
                ' chosen, which marks the new record as not owning the buffer.
                Dim pBuffer As Integer = Marshal.ReadInt32(m_pBuffer, 0)

                If Not pBuffer = 0 Then
                    oRet = New IP_ADAPTER_INFO(pBuffer)
                End If

                Return oRet
            End Get
        End Property

#End Region

#Region " Properties "

        Public ReadOnly Property iComboIndex() As Integer
            Get
                Return Marshal.ReadInt32(m_pBuffer, 4)
            End Get
        End Property

        Private Function PtrToString(ByRef pData As IntPtr, ByVal iMaxLength As Integer) As String
            Dim szRet As String = Nothing
            Dim bBuff() As Byte
            Dim i As Integer
            Dim iTextLen As Integer

            If Not IntPtr.Zero.Equals(pData) Then

                ReDim bBuff(iMaxLength - 1)
                Marshal.Copy(pData, bBuff, 0, iMaxLength)

                For i = 0 To iMaxLength - 1
                    If bBuff(i) = 0 Then
                        iTextLen = i
                        Exit For
                    End If
                Next
                szRet = System.Text.Encoding.ASCII.GetString(bBuff, 0, iTextLen)

            End If
            Return szRet

        End Function

        Private Function PtrToString(ByRef pData As IntPtr, ByVal iOffset As Integer, ByVal iMaxLength As Integer) As String

            Return PtrToString(New IntPtr(pData.ToInt32 + iOffset), iMaxLength)

        End Function

        Private Function PtrToIPString(ByRef pData As IntPtr, ByVal iOffset As Integer) As IP_ADDR_STRING
            Return New IP_ADDR_STRING(New IntPtr(pData.ToInt32 + iOffset))
        End Function

        ''' <summary>
        ''' Keeps the constant when any subkey under Suspend contains it, compared without case.
        ''' Otherwise it takes the first subkey name. With no subkeys it keeps the constant. Opening
        ''' assumes the Suspend key exists.
        ''' </summary>
        Private Function GetWiFiKeyName() As String
            Dim oKeys() As String
            Dim oKey As RegistryKey
            Dim strKeyName As String
            Dim iKeyName As Integer
            Const WIFriendlyName As String = "{98C5250D-C29A-4985-AE5F-AFE5367E5006}"
            Dim bFind As Boolean

            strKeyName = WIFriendlyName
            oKey = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Power\State\Suspend")
            oKeys = oKey.GetSubKeyNames
            oKey.Close()
            If Not (oKeys Is Nothing) AndAlso oKeys.Length > 0 Then
                bFind = False
                For iKeyName = 0 To UBound(oKeys)
                    If InStr(oKeys(iKeyName), strKeyName, CompareMethod.Text) Then
                        bFind = True
                    End If
                Next
                If Not bFind Then
                    strKeyName = oKeys(0)
                End If
            End If

            Return strKeyName
        End Function

        ''' <summary>
        ''' Keeps only the text after the last backslash of the native name; a name such as "A\B"
        ''' gives "B", and a name with no backslash is returned whole.
        ''' </summary>
        Public ReadOnly Property szAdapterName() As String
            Get
                Dim szName As String
                Dim iPos As Integer

                szName = PtrToString(m_pBuffer, 8, MAX_ADAPTER_NAME_LENGTH)
                iPos = InStrRev(szName, "\")
                If iPos > 0 Then szName = Mid(szName, iPos + 1)

                Return szName
            End Get
        End Property

        ''' <summary>
        ''' The device name used by every power call. It rereads the registry on each access, so
        ''' SetPowerState reads it twice.
        ''' </summary>
        Public ReadOnly Property szAdapterFullName() As String
            Get
                Return GetWiFiKeyName() & "\" & szAdapterName
            End Get
        End Property

        Public ReadOnly Property szDescription() As String
            Get
                Return PtrToString(m_pBuffer, 268, MAX_ADAPTER_DESCRIPTION_LENGTH)
            End Get
        End Property

        Public ReadOnly Property iAddressLength() As Integer
            Get
                Return Marshal.ReadInt32(m_pBuffer, 400)
            End Get
        End Property

        ''' <summary>
        ''' Always copies 8 bytes, whatever iAddressLength says.
        ''' </summary>
        Public ReadOnly Property bAddress() As Byte()
            Get
                Dim bBuff(MAX_ADAPTER_ADDRESS_LENGTH - 1) As Byte
                Dim i As Integer

                For i = 0 To MAX_ADAPTER_ADDRESS_LENGTH - 1
                    bBuff(i) = Marshal.ReadByte(m_pBuffer, 404 + i)
                Next

                Return bBuff
            End Get
        End Property

        Public ReadOnly Property Index() As Integer
            Get
                Return Marshal.ReadInt32(m_pBuffer, 412)
            End Get
        End Property

        ''' <summary>
        ''' Relies on implicit conversion from Integer to the enum.
        ''' </summary>
        Public ReadOnly Property iType() As iIP_AdapterTypeConstants
            Get
                Return Marshal.ReadInt32(m_pBuffer, 416)
            End Get
        End Property

        Public ReadOnly Property bDhcpEnabled() As Boolean
            Get

                Return CBool(Marshal.ReadInt32(m_pBuffer, 420))

            End Get
        End Property

        ''' <summary>
        ''' The native field at 424 is a pointer, so the view is built from the value stored there.
        ''' The lists that follow are embedded records, so their views point into this record
        ''' itself.
        ''' </summary>
        Public ReadOnly Property iCurrentIpAddress() As IP_ADDR_STRING
            Get
                Return New IP_ADDR_STRING(New IntPtr(Marshal.ReadInt32(m_pBuffer, 424)))
            End Get
        End Property

        Public ReadOnly Property oIpAddressList() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 428)
            End Get
        End Property

        Public ReadOnly Property oGatewayList() As IP_ADDR_STRING
            Get
                ' Embedded records are 40 bytes each: the gateway list is at 468, the DHCP server
                ' at 508, and the next field (bHaveWins) at 548.
                Return PtrToIPString(m_pBuffer, 428 + 40)
            End Get
        End Property

        Public ReadOnly Property oDhcpServer() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 428 + 80)
            End Get
        End Property

        Public ReadOnly Property bHaveWins() As Boolean
            Get
                Return CBool(Marshal.ReadInt32(m_pBuffer, 548))
            End Get
        End Property

        Public ReadOnly Property oPrimaryWinsServer() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 552)
            End Get
        End Property

        ''' <summary>
        ''' 552 + 40 = 592, and the lease times follow at 592 + 40 = 632.
        ''' </summary>
        Public ReadOnly Property oSecondaryWinsServer() As IP_ADDR_STRING
            Get
                Return PtrToIPString(m_pBuffer, 592)
            End Get
        End Property

        Public ReadOnly Property iLeaseObtained() As Integer
            Get
                Return Marshal.ReadInt32(m_pBuffer, 632)
            End Get
        End Property

        Public ReadOnly Property iLeaseExpires() As Integer
            Get
                Return Marshal.ReadInt32(m_pBuffer, 636)
            End Get
        End Property

#End Region

#Region " Constructors "

        Public Sub New(ByVal pBuffer As IntPtr)
            m_pBuffer = pBuffer
            m_bIsNext = False
        End Sub

        Public Sub New(ByVal iBuffer As Integer)
            m_pBuffer = New IntPtr(iBuffer)
            m_bIsNext = True
        End Sub

#End Region

        ''' <summary>
        ''' Frees the buffer that GetAdaptersInfo filled. Only the first adapter, which holds the
        ''' buffer's start, frees it; no adapter of the list may be read afterwards.
        ''' </summary>
        Friend Sub FreeBuffer()
            If Not m_bIsNext Then MarshalEx.FreeHGlobal(m_pBuffer)
        End Sub

        ''' <summary>
        ''' iState holds a usable value only when True is returned.
        ''' </summary>
        Public Function GetPowerState(ByRef iState As iPowerState) As Boolean
            Dim bRet As Boolean = False

            If GetDevicePower(szAdapterFullName, POWER_NAME, iState) = ERROR_SUCCESS Then

                bRet = True

            End If

            Return bRet
        End Function

        ''' <summary>
        ''' DevicePowerNotify comes first and its result is ignored; only SetDevicePower decides the
        ''' return value. Note that the two calls take the state and flag arguments in opposite
        ''' orders.
        ''' </summary>
        Public Function SetPowerState(ByVal iState As iPowerState) As Boolean
            Dim bRet As Boolean = False

            DevicePowerNotify(szAdapterFullName, iState, POWER_NAME)

            If SetDevicePower(szAdapterFullName, POWER_NAME, iState) = ERROR_SUCCESS Then

                bRet = True

            End If

            Return bRet

        End Function

        ''' <summary>
        ''' False when the state cannot be read or is PwrDeviceUnspecified or PwrPowerOff; any other
        ''' state, PwrSleep included, counts as on.
        ''' </summary>
        Public Function IsAdaptersPowerOn() As Boolean
            Dim bRet As Boolean = False
            Dim iState As iPowerState

            If GetPowerState(iState) Then

                Select Case iState
                    Case iPowerState.PwrDeviceUnspecified, iPowerState.PwrPowerOff
                    Case Else
                        bRet = True
                End Select

            End If

            Return bRet

        End Function

    End Class

    ''' <summary>
    ''' Fixed record of an adapter's short name, device name and power state, built once in the
    ''' constructor. SetAdaptersState matches entries by szAdapterName only.
    ''' </summary>
    Public Class clsAdapterState

#Region " Variables "

        Private m_szAdapterName As String
        Private m_szAdapterFullName As String
        Private m_iState As iPowerState

#End Region

#Region " Properties "

        Public ReadOnly Property szAdapterName() As String
            Get
                Return m_szAdapterName
            End Get
        End Property

        Public ReadOnly Property szAdapterFullName() As String
            Get
                Return m_szAdapterFullName
            End Get
        End Property

        Public ReadOnly Property iState() As iPowerState
            Get
                Return m_iState
            End Get
        End Property

#End Region

#Region " Constructors "

        Public Sub New(ByRef szAdapterName As String, ByRef szAdapterFullName As String, _
         ByVal iState As iPowerState)

            m_szAdapterName = szAdapterName
            m_szAdapterFullName = szAdapterFullName
            m_iState = iState

        End Sub

#End Region

    End Class

End Class
