''' <summary>
''' Declares P/Invoke entry points into a native 64-bit utility library that packs and unpacks byte
''' buffers. Each function takes an input array with its length and an output array, and returns an
''' Integer.
''' </summary>
Public Class AI64Utils
    Private Const AIUtility64 As String = "\AIUtility\64\AIUtility64.dll"

    <Runtime.InteropServices.DllImport(AIUtility64, CharSet:=Runtime.InteropServices.CharSet.Unicode, EntryPoint:="PackUK", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl)>
    Friend Shared Function PackUK(ByVal indata() As Byte, ByVal insize As Integer, ByVal outdata() As Byte) As Integer
    End Function

    ''' <summary>
    ''' Unlike PackUK, Pack and UnPack also take a second byte array p with its own length psize,
    ''' passed alongside the input.
    ''' </summary>
    <Runtime.InteropServices.DllImport(AIUtility64, CharSet:=Runtime.InteropServices.CharSet.Unicode, EntryPoint:="Pack", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl)>
    Friend Shared Function Pack(ByVal indata() As Byte, ByVal insize As Integer, ByVal outdata() As Byte, ByVal p() As Byte, ByVal psize As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport(AIUtility64, CharSet:=Runtime.InteropServices.CharSet.Unicode, EntryPoint:="UnPack", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl)>
    Friend Shared Function UnPack(ByVal indata() As Byte, ByVal insize As Integer, ByVal outdata() As Byte, ByVal p() As Byte, ByVal psize As Integer) As Integer
    End Function

End Class
