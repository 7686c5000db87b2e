' Wraps a native HID library for a form-based reader. ConnectToHID hands four callbacks to the
' library and then connects with the form's window handle; from then on the library reports plug,
' unplug, change and read events back through those delegates. Devices are addressed either by an
' integer handle from hidGetHandle or directly by vendor and product ID. isConnected holds the
' last connect result and is cleared on disconnect.
Imports System.Runtime.InteropServices
Module HIDDLLInterface
    ''' <summary>
    ''' Set from hidConnect's result in ConnectToHID, and set to False in DisconnectFromHID before
    ''' the native disconnect runs, so it reads False even when that call fails.
    ''' </summary>
    Public isConnected As Boolean

    '----------------------------------- pnp/notify cluster ------------------------------
    Public Delegate Sub hidDeviceChangeDelegate()
    Public Delegate Sub hidDeviceEventDelegate(ByVal pHandle As Integer)
    Public Delegate Sub hidReadEventDelegate(ByVal pHandle As Integer, ByVal pPnpDevIdx As Integer)
    '----------------------------------- pnp/notify cluster --------- end ----------------

    '----------------------------------- utility cluster ---------------------------------
    <DllImport("Dll/hiddll.dll")> Public Function hidGetVendorName(ByVal vendorNameBuffer As Text.StringBuilder, ByVal vendorNameBufferLength As Integer) As Integer
    End Function
    ''' <summary>
    ''' The delegates live in module fields so they stay reachable for as long as the native library
    ''' may call them. A delegate referenced only during the registering call could be garbage
    ''' collected while native code still holds it.
    ''' </summary>
    Private changeCallback As hidDeviceChangeDelegate
    Private pluggedCallback, unpluggedCallback As hidDeviceEventDelegate
    Private readCallback As hidReadEventDelegate

    ''' <summary>
    ''' Every callback is registered before hidConnect, so no event can arrive without a handler.
    ''' The read callback drops the device index and passes only the handle to OnRead. ToInt32
    ''' throws OverflowException if the window handle does not fit in 32 bits.
    ''' </summary>
    Public Function ConnectToHID(ByVal reader As USBReader) As Boolean
        changeCallback = AddressOf reader.OnChanged
        pluggedCallback = AddressOf reader.OnPlugged
        unpluggedCallback = AddressOf reader.OnUnplugged
        readCallback = Sub(pHandle, pPnpDevIdx) reader.OnRead(pHandle)
        hidSetDeviceChangeCallback(changeCallback)
        hidSetDevicePluggedCallback(pluggedCallback)
        hidSetDeviceUnpluggedCallback(unpluggedCallback)
        hidSetReadNotifyCallback(readCallback)
        isConnected = hidConnect(reader.Handle.ToInt32())
        Return isConnected
    End Function
    <DllImport("Dll/hiddll.dll")> Public Function hidConnect(ByVal pHostWin As Integer) As Boolean
    End Function

    <DllImport("Dll/hiddll.dll")> Public Function hidGetVendorID(ByVal pHandle As Integer) As Int16
    End Function


    <DllImport("Dll/hiddll.dll")> Public Function hidGetProductID(ByVal pHandle As Integer) As Int16
    End Function
    ''' <summary>
    ''' isConnected is cleared first, whatever hidDisconnect returns.
    ''' </summary>
    Public Function DisconnectFromHID() As Boolean
        isConnected = False
        Return hidDisconnect()
    End Function
    <DllImport("Dll/hiddll.dll")> Public Function hidDisconnect() As Boolean
    End Function

    <DllImport("Dll/hiddll.dll")> Public Function hidGetHandle(ByVal vendorID As Int16, ByVal productID As Int16) As Integer
    End Function

    '----------------------------------- utility cluster -------------------- end -------------------

    '----------------------------------- pnp/notify cluster ------------------------------

    <DllImport("Dll/hiddll.dll")> Public Sub hidSetReadNotify(ByVal pHandle As Int32, ByVal enable As Boolean)
    End Sub
    <DllImport("Dll/hiddll.dll")> Public Sub hidSetMessageNotify(ByVal pHandle As Int32, ByVal msgID As Integer, ByVal enable As Boolean)
    End Sub
    '----------------------------------- pnp/notify cluster --------- end ----------------

    '----------------------------------- data transfer cluster ---------------------------
    <DllImport("Dll/hiddll.dll")> Public Function hidRead(ByVal pHandle As Integer, ByRef pReadBuffer As Byte) As Boolean
    End Function

    ''' <summary>
    ''' The buffer's first byte is passed ByRef, so callers pass element 0 of their output array, as
    ''' WriteBwdChannelData and SendTimeToHub do with BufferOut(0).
    ''' </summary>
    <DllImport("Dll/hiddll.dll")> Public Function hidWriteEx(ByVal vendorID As Int16, ByVal productID As Int16, ByRef pBuffer As Byte) As Boolean
    End Function

    '----------------------------------- data transfer cluster --------- end ----------------
    <DllImport("Dll/hiddll.dll")> Public Function hidIsAvailable(ByVal vendorID As Int16, ByVal productID As Int16) As Boolean
    End Function
    <DllImport("Dll/hiddll.dll")> Public Function hidGetItemCount() As Integer
    End Function

    <DllImport("Dll/hiddll.dll")> Public Function hidGetInputReportLength(ByVal pHandle As Integer) As Integer
    End Function

    <DllImport("Dll/hiddll.dll")> Public Function hidGetOutputReportLength(ByVal pHandle As Integer) As Integer
    End Function
    '------------------------------------ callback signal cluster ------------------------
    <DllImport("Dll/hiddll.dll")> Public Sub hidSetDeviceChangeCallback(ByVal callbackFunction As hidDeviceChangeDelegate)
    End Sub
    <DllImport("Dll/hiddll.dll")> Public Sub hidSetDevicePluggedCallback(ByVal callbackFunction As hidDeviceEventDelegate)
    End Sub
    <DllImport("Dll/hiddll.dll")> Public Sub hidSetDeviceUnpluggedCallback(ByVal callbackFunction As hidDeviceEventDelegate)
    End Sub
    <DllImport("Dll/hiddll.dll")> Public Sub hidSetReadNotifyCallback(ByVal callbackFunction As hidReadEventDelegate)
    End Sub
    '------------------------------------ callback signal cluster --------- end ------------
End Module

''' <summary>
''' Holds a vendor ID, product ID and handle as 64-bit Long fields, wider than the Int16 IDs and
''' Integer handles the imports use.
''' </summary>
Public Structure udtVidPidRef
    Dim vendorID As Long
    Dim productID As Long
    Dim handle As Long
End Structure
