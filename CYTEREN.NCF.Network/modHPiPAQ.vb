''' <summary>
''' Checks whether the ipaqutil.dll library can be loaded and, if so, reads or sets the wireless LAN
''' radio state through it. IsHPiPAQ loads the library once, frees it at once, and caches both the
''' outcome and the fact that a check finished. If LoadLibrary throws, the check stays unfinished
''' and the next call tries again. GetWLANPowerState and SetWLANPowerState call the library only
''' when the check succeeded; otherwise they return False and leave iStatus unchanged.
''' </summary>
Public Module modHPiPAQ

    Private Declare Function iPAQSetWLANRadio Lib "ipaqutil.dll" Alias "iPAQSetWLANRadio" (ByRef iStatus As iPAQPowerState) As Boolean
    Private Declare Function iPAQGetWLANRadioStatus Lib "ipaqutil.dll" Alias "iPAQGetWLANRadioStatus" (ByRef iStatus As iPAQPowerState) As Boolean

    Private Declare Function iPAQSetBlueToothRadio Lib "ipaqutil.dll" Alias "iPAQSetBlueToothRadio" (ByRef iStatus As iPAQPowerState) As Boolean
    Private Declare Function iPAQGetBlueToothRadioStatus Lib "ipaqutil.dll" Alias "iPAQGetBlueToothRadioStatus" (ByRef iStatus As iPAQPowerState) As Boolean

    Private Declare Function LoadLibrary Lib "coredll.dll" Alias "LoadLibraryW" (ByVal lpLibFileName As String) As Integer
    Private Declare Function FreeLibrary Lib "coredll.dll" (ByVal hLibModule As Integer) As Boolean

    Private m_bIsHPiPAQ As Boolean = False
    Private m_bIsCheckHPiPAQ As Boolean = False

    Public Enum iPAQPowerState
        PowerOff = 0
        PowerOn = 1
    End Enum

    Public Function IsHPiPAQ() As Boolean

        If Not m_bIsCheckHPiPAQ Then

            m_bIsHPiPAQ = False
            Dim hModule As Integer
            Try
                hModule = LoadLibrary("ipaqutil.dll")

                If hModule Then
                    FreeLibrary(hModule)
                    m_bIsHPiPAQ = True
                End If
                m_bIsCheckHPiPAQ = True
            Catch expTest As Exception
            End Try
        End If

        Return m_bIsHPiPAQ

    End Function

    Public Function GetWLANPowerState(ByRef iStatus As iPAQPowerState) As Boolean
        If IsHPiPAQ() Then
            Return iPAQGetWLANRadioStatus(iStatus)
        End If
    End Function

    Public Function SetWLANPowerState(ByRef iStatus As iPAQPowerState) As Boolean
        If IsHPiPAQ() Then
            Return iPAQSetWLANRadio(iStatus)
        End If
    End Function


End Module
