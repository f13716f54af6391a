' Reports the machine's native processor architecture by calling GetNativeSystemInfo and mapping
' its architecture code onto the reflection ProcessorArchitecture enum. Because the native variant
' is used, a 32-bit process on 64-bit Windows still gets the hardware's real architecture.
Imports System.Reflection
Module ProcessorHelper
    ''' <summary>
    ''' The fields follow the order and sizes of the native SYSTEM_INFO structure, because the API
    ''' fills it by reference.
    ''' </summary>
    Private Structure SYSTEM_INFO
        Public wProcessorArchitecture As System.Int16
        Public wReserved As Int16
        Public dwPageSize As Int32
        Public lpMinimumApplicationAddress As IntPtr
        Public lpMaximumApplicationAddress As IntPtr
        Public dwActiveProcessorMask As System.IntPtr
        Public dwNumberOfProcessors As Int32
        Public dwProcessorType As Int32
        Public dwAllocationGranularity As Int32
        Public wProcessorLevel As Int16
        Public wProcessorRevision As Int16
    End Structure

    Private Const PROCESSOR_ARCHITECTURE_INTEL As Integer = 0
    Private Const PROCESSOR_ARCHITECTURE_IA64 As Integer = 6
    Private Const PROCESSOR_ARCHITECTURE_AMD64 As Integer = 9

    ''' <summary>
    ''' The DllImport attribute binds this empty body to the kernel32 export at run time.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll")>
    Private Sub GetNativeSystemInfo(ByRef lpSystemInfo As SYSTEM_INFO)
        ' Dummy declaration; implementation is auto-generated.
    End Sub

    Public Function GetProcessorArchitecture() As ProcessorArchitecture
        Dim pa As ProcessorArchitecture

        Dim si As SYSTEM_INFO
        GetNativeSystemInfo(si)

        Select Case si.wProcessorArchitecture
            Case PROCESSOR_ARCHITECTURE_AMD64
                pa = ProcessorArchitecture.Amd64
            Case PROCESSOR_ARCHITECTURE_IA64
                pa = ProcessorArchitecture.IA64
            Case PROCESSOR_ARCHITECTURE_INTEL
                pa = ProcessorArchitecture.X86
            ' Any architecture code not listed above maps to None.
            Case Else
                pa = ProcessorArchitecture.None
        End Select

        Return pa
    End Function

End Module
