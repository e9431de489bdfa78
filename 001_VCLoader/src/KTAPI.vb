Imports System.Runtime.InteropServices

''' <summary>
''' Shared P/Invoke entry points into the cdecl library ktapi.dll. Each call reports success or
''' failure through _API_StatusEnum instead of throwing, but a missing or unloadable library
''' surfaces as a .NET exception on the first call.
''' </summary>
Public Class KTAPI
    ''' <summary>
    ''' Success is the value 1 and failure is 0, so callers test for equality with _API_se_OK and
    ''' treat any other returned number as not OK.
    ''' </summary>
    Public Enum _API_StatusEnum
        _API_se_OK = 1
        _API_se_Error = 0
    End Enum

    ''' <summary>
    ''' Source selector for KT_API_Open; the loader opens with sfInternal.
    ''' </summary>
    Public Enum _API_sf
        sfNewest = 0
        sfBIOS = 1
        sfDISK = 2
        sfInternal = 3
    End Enum

    <DllImport("ktapi.dll", EntryPoint:="KT_API_Open", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function KT_API_Open(ByVal sf As _API_sf) As _API_StatusEnum
    End Function

    <DllImport("ktapi.dll", EntryPoint:="KT_API_Close", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function KT_API_Close() As _API_StatusEnum
    End Function

    <DllImport("ktapi.dll", EntryPoint:="SetGPIODir", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetGPIODir(ByVal GPIO As Byte) As _API_StatusEnum
    End Function

    ''' <summary>
    ''' SetClr crosses the boundary as a 32-bit Integer, while the pin number is a single byte.
    ''' </summary>
    <DllImport("ktapi.dll", EntryPoint:="SetClrGPIO", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetClrGPIO(ByVal GPIO As Byte, ByVal SetClr As Integer) As _API_StatusEnum
    End Function

    <DllImport("ktapi.dll", EntryPoint:="SetGPIOValue", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetGPIOValue(ByVal Index As Integer, ByVal Value As UInteger) As _API_StatusEnum
    End Function

    <DllImport("ktapi.dll", EntryPoint:="SetGPIOConfig", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SetGPIOConfig(ByVal Index As Integer, ByVal Value As UInteger) As _API_StatusEnum
    End Function

    ''' <summary>
    ''' The pin reading comes back through the ByRef Value argument; the return value carries only
    ''' the status.
    ''' </summary>
    <DllImport("ktapi.dll", EntryPoint:="GetGPIOValue", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function GetGPIOValue(ByVal Index As Integer, ByRef Value As UInteger) As _API_StatusEnum
    End Function
End Class
