''' <summary>
''' Static P/Invoke entry points into the headset chip's native TestEngine.dll. openTestEngine
''' returns a handle, 0 on failure; every other call returns a status, 1 for success.
''' </summary>
Public NotInheritable Class TestEngine

    ''' <summary>
    ''' This is the only engine kind. As the first member its value is 0, and that is the value
    ''' openTestEngine receives.
    ''' </summary>
    Public Enum TE_ENGINE
        TE_ENGINE_BTUSB
    End Enum

    ''' <summary>
    ''' CharSet.Ansi marshals transDescr as a narrow, NUL-terminated string. The returned handle is
    ''' the first argument of every other call in this class.
    ''' </summary>
    <DllImport("TestEngine.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function openTestEngine(ByVal engine As TE_ENGINE, ByVal transDescr As String, ByVal dataRate As Integer, ByVal retryTimeOut As Integer, ByVal usbTimeOut As Integer) As UInteger
    End Function

    <DllImport("TestEngine.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function closeTestEngine(ByVal handle As UInteger) As Integer
    End Function

    ''' <summary>
    ''' The native side writes the chip name into the StringBuilder. The length argument tells it
    ''' how many characters it may write, so the builder's capacity must be at least length.
    ''' </summary>
    <DllImport("TestEngine.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function teGetChipDisplayName(ByVal handle As UInteger, ByVal length As UShort, ByVal name As StringBuilder) As Integer
    End Function

    <DllImport("TestEngine.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function bccmdSetColdReset(ByVal handle As UInteger, ByVal timeOut As Integer) As Integer
    End Function

    ''' <summary>
    ''' The In and Out attributes make the marshaller copy data back after the call, so the native
    ''' side fills the caller's array. lengthRead returns how many 16-bit words were actually read.
    ''' </summary>
    <DllImport("TestEngine.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function psRead(ByVal handle As UInteger, ByVal key As UShort, ByVal store As UShort, ByVal length As UShort, <[In], Out> ByVal data As UShort(), ByRef lengthRead As UShort) As Integer
    End Function

    ''' <summary>
    ''' The data array is passed in only; length gives how many of its words form the key's value.
    ''' </summary>
    <DllImport("TestEngine.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function psWrite(ByVal handle As UInteger, ByVal key As UShort, ByVal store As UShort, ByVal length As UShort, ByVal data As UShort()) As Integer
    End Function

    <DllImport("TestEngine.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function psClear(ByVal handle As UInteger, ByVal key As UShort, ByVal store As UShort) As Integer
    End Function

    <DllImport("TestEngine.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function psFactoryRestoreAll(ByVal handle As UInteger) As Integer
    End Function

    <DllImport("TestEngine.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function psMergeFromFile(ByVal handle As UInteger, ByVal fileName As String) As Integer
    End Function

    ''' <summary>
    ''' The address comes back in three parts through the ByRef arguments. psWriteBdAddr takes the
    ''' same three parts.
    ''' </summary>
    <DllImport("TestEngine.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function psReadBdAddr(ByVal handle As UInteger, ByRef lap As UInteger, ByRef uap As UInteger, ByRef nap As UInteger) As Integer
    End Function

    <DllImport("TestEngine.dll", CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function psWriteBdAddr(ByVal handle As UInteger, ByVal lap As UInteger, ByVal uap As UInteger, ByVal nap As UInteger) As Integer
    End Function

End Class
