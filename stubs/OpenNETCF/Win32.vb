' Stand-in for the OpenNETCF registry and memory helpers of Windows CE, written for this project
' from its callers (GNetPlus.vb, clsNetworkAdapters.vb). The registry hands on to
' Microsoft.Win32.Registry, which Mono keeps in files (MONO_REGISTRY_PATH).
Imports System.Runtime.InteropServices

Namespace OpenNETCF.Win32

    Public NotInheritable Class Registry
        Public Shared ReadOnly LocalMachine As New RegistryKey(Microsoft.Win32.Registry.LocalMachine)
    End Class

    Public Class RegistryKey
        Private ReadOnly m_oKey As Microsoft.Win32.RegistryKey

        Friend Sub New(ByVal oKey As Microsoft.Win32.RegistryKey)
            m_oKey = oKey
        End Sub

        Public Function CreateSubKey(ByVal subkey As String) As RegistryKey
            Return New RegistryKey(m_oKey.CreateSubKey(subkey))
        End Function

        ''' <summary>
        ''' Nothing when the key does not exist.
        ''' </summary>
        Public Function OpenSubKey(ByVal name As String) As RegistryKey
            Dim oKey As Microsoft.Win32.RegistryKey = m_oKey.OpenSubKey(name)
            If oKey Is Nothing Then Return Nothing
            Return New RegistryKey(oKey)
        End Function

        Public Function GetSubKeyNames() As String()
            Return m_oKey.GetSubKeyNames()
        End Function

        Public Function GetValue(ByVal name As String) As Object
            Return m_oKey.GetValue(name)
        End Function

        Public Sub Close()
            m_oKey.Close()
        End Sub
    End Class

End Namespace

Namespace OpenNETCF.Runtime.InteropServices

    Public NotInheritable Class MarshalEx
        Private Declare Function LocalAlloc Lib "coredll.dll" (ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
        Private Declare Function LocalFree Lib "coredll.dll" (ByVal hMem As IntPtr) As IntPtr

        ''' <summary>
        ''' As on the handheld, from coredll's LocalAlloc (fixed memory; the stand-in's lies below 2
        ''' GiB, as callers keep its addresses in 32 bits); Marshal.AllocHGlobal where coredll is
        ''' not found.
        ''' </summary>
        Public Shared Function AllocHGlobal(ByVal cb As Integer) As IntPtr
            Try
                Dim pMem As IntPtr = LocalAlloc(0, cb)
                If pMem = IntPtr.Zero Then Throw New OutOfMemoryException()
                Return pMem
            Catch ex As DllNotFoundException
            Catch ex As EntryPointNotFoundException
            End Try
            Return Marshal.AllocHGlobal(cb)
        End Function

        ''' <summary>
        ''' Frees what AllocHGlobal gave: with coredll's LocalFree, or Marshal.FreeHGlobal where
        ''' coredll is not found.
        ''' </summary>
        Public Shared Sub FreeHGlobal(ByVal hglobal As IntPtr)
            Try
                LocalFree(hglobal)
                Return
            Catch ex As DllNotFoundException
            Catch ex As EntryPointNotFoundException
            End Try
            Marshal.FreeHGlobal(hglobal)
        End Sub
    End Class

End Namespace
