' Stand-in for Windows' side of DirectShow, which this machine lacks: a video capture device and
' the COM objects that the system hands out for it (moniker, property bag, filter, pins and
' enumerators). Each is a real COM object to the runtime, an interface pointer whose first field
' points at a vtable of delegates, so Marshal.ReleaseComObject works on it. Objects are never freed.
Imports System.Runtime.InteropServices.ComTypes
Imports DirectShowLib

Delegate Function Fn1(this As IntPtr) As Integer
Delegate Function Fn2(this As IntPtr, a As IntPtr) As Integer
Delegate Function Fn3(this As IntPtr, a As IntPtr, b As IntPtr) As Integer
Delegate Function Fn4(this As IntPtr, a As IntPtr, b As IntPtr, c As IntPtr) As Integer
Delegate Function Fn5(this As IntPtr, a As IntPtr, b As IntPtr, c As IntPtr, d As IntPtr) As Integer
Delegate Function GetProperty(this As IntPtr, propSet As IntPtr, id As Integer, instance As IntPtr, instanceSize As Integer, data As IntPtr, dataSize As Integer, returned As IntPtr) As Integer

Public Class ComObject
    Const E_NOTIMPL = &H80004001, E_NOINTERFACE = &H80004002
    Shared ReadOnly IUnknown As New Guid("00000000-0000-0000-C000-000000000046")
    Shared ReadOnly NotImplemented As New Fn1(Function(this) E_NOTIMPL)
    ' The vtables' delegates, kept alive for the life of the process.
    Shared ReadOnly Kept As New List(Of [Delegate])
    ReadOnly Faces As New Dictionary(Of Guid, IntPtr)
    Dim Count As Integer

    ' Adds an interface: a vtable of IUnknown's three methods and the given ones (Nothing for a
    ' slot the callers never reach). The first interface is also the object's IUnknown.
    Public Sub Expose(iid As Guid, ParamArray methods() As [Delegate])
        Dim all = New [Delegate]() {New Fn3(AddressOf QueryInterface), New Fn1(AddressOf AddRef), New Fn1(AddressOf Release)}.Concat(methods).ToArray
        Dim vtable = Marshal.AllocHGlobal(all.Length * IntPtr.Size), face = Marshal.AllocHGlobal(IntPtr.Size)
        Kept.AddRange(all)
        For i = 0 To all.Length - 1
            Marshal.WriteIntPtr(vtable, i * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(If(all(i), NotImplemented)))
        Next
        Marshal.WriteIntPtr(face, vtable)
        If Faces.Count = 0 Then Faces(IUnknown) = face
        Faces(iid) = face
    End Sub

    Function QueryInterface(this As IntPtr, riid As IntPtr, ppv As IntPtr) As Integer
        Dim face As IntPtr
        Faces.TryGetValue(Marshal.PtrToStructure(Of Guid)(riid), face)
        Marshal.WriteIntPtr(ppv, face)
        If face = IntPtr.Zero Then Return E_NOINTERFACE
        AddRef(face)
        Return 0
    End Function

    Function AddRef(this As IntPtr) As Integer
        Return Threading.Interlocked.Increment(Count)
    End Function

    Function Release(this As IntPtr) As Integer
        Return Threading.Interlocked.Decrement(Count)
    End Function

    ' The object's IUnknown pointer, AddRef'd for the one it is handed to.
    Public Function Hand() As IntPtr
        AddRef(IntPtr.Zero)
        Return Faces(IUnknown)
    End Function
End Class

Public Class CaptureDevice
    Inherits ComObject
    Const E_INVALIDARG = &H80070057, VFW_E_INVALIDMEDIATYPE = &H80040200
    Shared ReadOnly MediaTypeVideo As New Guid("73646976-0000-0010-8000-00AA00389B71")
    Shared ReadOnly PinPropertySet As New Guid("9b00f101-1567-11d1-b3f1-00aa003761c5")
    ReadOnly Name As String, Formats As Integer(,), Pages As Guid()
    Dim Current As Integer

    ' Makes a device and returns its moniker. Formats holds a (width, height, bit count) row for
    ' each video format, current is the index of the current one; pages are property page CLSIDs.
    Public Shared Function Create(name As String, formats As Integer(,), current As Integer, ParamArray pages() As Guid) As IMoniker
        Return Marshal.GetObjectForIUnknown(New CaptureDevice(name, formats, current, pages).Hand)
    End Function

    Sub New(name As String, formats As Integer(,), current As Integer, pages() As Guid)
        Me.Name = name
        Me.Formats = formats
        Me.Current = current
        Me.Pages = pages
        ' IMoniker's BindToObject and BindToStorage, after IPersistStream's slots.
        Expose(GetType(IMoniker).GUID, Nothing, Nothing, Nothing, Nothing, Nothing, New Fn5(AddressOf BindToObject), New Fn5(AddressOf BindToStorage))
    End Sub

    ' A new filter instance, as the interface riid names.
    Function BindToObject(this As IntPtr, pbc As IntPtr, pmkToLeft As IntPtr, riid As IntPtr, ppv As IntPtr) As Integer
        Dim filter As New ComObject
        filter.Expose(GetType(IBaseFilter).GUID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, New Fn2(
            Function(self, ppEnum)
                Dim pins As New List(Of ComObject) From {NewPin(filter, PinCategory.Preview, "Anteprima")}
                If Formats.Length > 0 Then pins.Add(NewPin(filter, PinCategory.Capture, "Cattura"))
                Marshal.WriteIntPtr(ppEnum, NewEnumerator(GetType(IEnumPins).GUID, pins.Count, Function(i) pins(i).Hand).Hand)
                Return 0
            End Function))
        If Pages.Length > 0 Then filter.Expose(GetType(ISpecifyPropertyPages).GUID, New Fn2(AddressOf GetPages))
        Return filter.QueryInterface(this, riid, ppv)
    End Function

    ' A property bag whose FriendlyName is the device's name; an error when it has none.
    Function BindToStorage(this As IntPtr, pbc As IntPtr, pmkToLeft As IntPtr, riid As IntPtr, ppv As IntPtr) As Integer
        Dim bag As New ComObject
        bag.Expose(GetType(IPropertyBag).GUID, New Fn4(
            Function(self, propName, pVar, errorLog)
                Marshal.WriteInt16(pVar, 0)
                If Name Is Nothing OrElse Marshal.PtrToStringUni(propName) <> "FriendlyName" Then Return E_INVALIDARG
                Marshal.WriteInt16(pVar, 8) ' VT_BSTR
                Marshal.WriteIntPtr(pVar, 8, Marshal.StringToBSTR(Name))
                Return 0
            End Function))
        Return bag.QueryInterface(this, riid, ppv)
    End Function

    ' CAUUID: the count, then a CoTaskMem array of the page CLSIDs.
    Function GetPages(this As IntPtr, pPages As IntPtr) As Integer
        Dim elems = Marshal.AllocCoTaskMem(16 * Pages.Length)
        For i = 0 To Pages.Length - 1
            Marshal.Copy(Pages(i).ToByteArray, 0, elems + 16 * i, 16)
        Next
        Marshal.WriteInt32(pPages, Pages.Length)
        Marshal.WriteIntPtr(pPages, IntPtr.Size, elems)
        Return 0
    End Function

    ' An output pin of the filter: PIN_INFO, its category, its media types and, on the capture
    ' pin, the stream format.
    Function NewPin(filter As ComObject, category As Guid, pinName As String) As ComObject
        Dim pin As New ComObject
        pin.Expose(GetType(IPin).GUID, Nothing, Nothing, Nothing, Nothing, Nothing, New Fn2(
            Function(self, info)
                Dim chars = (pinName & vbNullChar).ToCharArray
                Marshal.WriteIntPtr(info, filter.Hand)
                Marshal.WriteInt32(info, IntPtr.Size, PinDirection.Output)
                Marshal.Copy(chars, 0, info + IntPtr.Size + 4, chars.Length)
                Return 0
            End Function), Nothing, Nothing, Nothing, New Fn2(
            Function(self, ppEnum)
                Marshal.WriteIntPtr(ppEnum, NewEnumerator(GetType(IEnumMediaTypes).GUID, Formats.GetLength(0), AddressOf MediaType).Hand)
                Return 0
            End Function))
        pin.Expose(GetType(IKsPropertySet).GUID, Nothing, New GetProperty(
            Function(self, propSet, id, instance, instanceSize, data, dataSize, returned)
                If Marshal.PtrToStructure(Of Guid)(propSet) <> PinPropertySet OrElse id <> 0 OrElse dataSize < 16 Then Return E_INVALIDARG
                Marshal.Copy(category.ToByteArray, 0, data, 16)
                If returned <> IntPtr.Zero Then Marshal.WriteInt32(returned, 16)
                Return 0
            End Function))
        If category = PinCategory.Capture Then pin.Expose(GetType(IAMStreamConfig).GUID, New Fn2(AddressOf SetFormat), New Fn2(
            Function(self, ppmt)
                Marshal.WriteIntPtr(ppmt, MediaType(Current))
                Return 0
            End Function))
        Return pin
    End Function

    ' Makes current the format whose VIDEOINFOHEADER the media type holds.
    Function SetFormat(this As IntPtr, pmt As IntPtr) As Integer
        Dim mt = Marshal.PtrToStructure(Of AMMediaType)(pmt)
        If mt.formatType <> FormatType.VideoInfo OrElse mt.formatPtr = IntPtr.Zero Then Return VFW_E_INVALIDMEDIATYPE
        Dim bmi = Marshal.PtrToStructure(Of VideoInfoHeader)(mt.formatPtr).BmiHeader
        For i = 0 To Formats.GetLength(0) - 1
            If Formats(i, 0) = bmi.Width AndAlso Formats(i, 1) = bmi.Height AndAlso Formats(i, 2) = bmi.BitCount Then
                Current = i
                Return 0
            End If
        Next
        Return VFW_E_INVALIDMEDIATYPE
    End Function

    ' The index-th format as an AM_MEDIA_TYPE with its VIDEOINFOHEADER, both in CoTaskMem.
    Function MediaType(index As Integer) As IntPtr
        Dim vih As New VideoInfoHeader, p = Marshal.AllocCoTaskMem(Marshal.SizeOf(GetType(AMMediaType)))
        vih.BmiHeader.Size = Marshal.SizeOf(GetType(BitmapInfoHeader))
        vih.BmiHeader.Width = Formats(index, 0)
        vih.BmiHeader.Height = Formats(index, 1)
        vih.BmiHeader.Planes = 1
        vih.BmiHeader.BitCount = Formats(index, 2)
        Dim mt As New AMMediaType With {.majorType = MediaTypeVideo, .formatType = FormatType.VideoInfo, .formatSize = Marshal.SizeOf(vih)}
        mt.formatPtr = Marshal.AllocCoTaskMem(mt.formatSize)
        Marshal.StructureToPtr(vih, mt.formatPtr, False)
        Marshal.StructureToPtr(mt, p, False)
        Return p
    End Function

    ' IEnumPins or IEnumMediaTypes: Next hands out one item at a time, then S_FALSE.
    Shared Function NewEnumerator(iid As Guid, count As Integer, item As Func(Of Integer, IntPtr)) As ComObject
        Dim enumerator As New ComObject, position = 0
        enumerator.Expose(iid, New Fn4(
            Function(self, wanted, items, fetched)
                Dim found = position < count
                Marshal.WriteIntPtr(items, If(found, item(position), IntPtr.Zero))
                If fetched <> IntPtr.Zero Then Marshal.WriteInt32(fetched, If(found, 1, 0))
                If Not found Then Return 1
                position += 1
                Return 0
            End Function))
        Return enumerator
    End Function
End Class
