''' <summary>
''' The enterprise licence client id through the native d3iphelper.dll: the counterparts of
''' Pick's DoBuildClientIdWcf and DoSendTelnetClientIdWcf.
''' </summary>
Friend Module D3IPHelper
    Private Declare Function BuildClientId Lib "d3iphelper.dll" (ByVal SocketHandle As UInteger, ByVal Buffer As Byte(), ByVal BufSize As Integer) As Integer
    Private Declare Function SendTelnetClientId Lib "d3iphelper.dll" (ByVal SocketHandle As UInteger, ByVal Command As Byte, ByVal Buffer As Byte(), ByVal BufSize As Integer) As Integer

    Friend Function DoBuildClientId(ByVal SocketHandle As IntPtr, ByRef Buffer As Byte(), ByVal BufSize As Integer) As Integer
        ' The handle is narrowed to 32 bits; ToInt32 throws OverflowException for a 64-bit value
        ' outside the Int32 range, and a negative value fails the checked conversion to UInteger.
        Return BuildClientId(CType(SocketHandle.ToInt32(), UInteger), Buffer, BufSize)
    End Function

    Friend Function DoSendTelnetClientId(ByVal SocketHandle As IntPtr) As Integer
        ' The one-element array is only a placeholder, because the size passed with it is 0.
        Dim tmpBuffer(0) As Byte
        Return SendTelnetClientId(CType(SocketHandle.ToInt32(), UInteger), Convert.ToByte(39), tmpBuffer, 0)
    End Function
End Module
