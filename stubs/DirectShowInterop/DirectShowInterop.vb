' Replacement of the DirectShow interop library, which no registry serves here: only what the
' library calls, declared with the real IIDs and vtable order so that it works against DirectShow.

<ComImport, Guid("56a86895-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IBaseFilter
    ' Slots before EnumPins, which the library does not call.
    Sub GetClassID()
    Sub [Stop]()
    Sub Pause()
    Sub Run()
    Sub GetState()
    Sub SetSyncSource()
    Sub GetSyncSource()
    ''' <summary>
    ''' The real IBaseFilter has four more slots after EnumPins (FindPin, QueryFilterInfo,
    ''' JoinFilterGraph, QueryVendorInfo), which this stub leaves out.
    ''' </summary>
    <PreserveSig> Function EnumPins(<Out> ByRef ppEnum As IEnumPins) As Integer
End Interface

<ComImport, Guid("56a86892-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IEnumPins
    ''' <summary>
    ''' Only Next is declared, while the real IEnumPins also has Skip, Reset and Clone.
    ''' </summary>
    <PreserveSig> Function [Next](cPins As Integer, <[In], Out, MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(DsMarshaler))> ppPins As IPin(), pcFetched As IntPtr) As Integer
End Interface

<ComImport, Guid("56a86891-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IPin
    ' Slots before QueryPinInfo, which the library does not call.
    Sub Connect()
    Sub ReceiveConnection()
    Sub Disconnect()
    Sub ConnectedTo()
    Sub ConnectionMediaType()
    <PreserveSig> Function QueryPinInfo(<Out> ByRef pInfo As PinInfo) As Integer
    Sub QueryDirection()
    Sub QueryId()
    Sub QueryAccept()
    ''' <summary>
    ''' The real IPin goes on with QueryInternalConnections, EndOfStream, BeginFlush, EndFlush and
    ''' NewSegment, and none of them is declared here.
    ''' </summary>
    <PreserveSig> Function EnumMediaTypes(<Out> ByRef ppEnum As IEnumMediaTypes) As Integer
End Interface

<ComImport, Guid("89c31040-846b-11ce-97d3-00aa0055595a"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IEnumMediaTypes
    ''' <summary>
    ''' As with IEnumPins, the real Skip, Reset and Clone are left out.
    ''' </summary>
    <PreserveSig> Function [Next](cMediaTypes As Integer, <[In], Out, MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(DsMarshaler))> ppMediaTypes As AMMediaType(), pcFetched As IntPtr) As Integer
End Interface

<ComImport, Guid("C6E13340-30AC-11d0-A18C-00A0C9118956"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IAMStreamConfig
    <PreserveSig> Function SetFormat(<[In], MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(DsMarshaler))> pmt As AMMediaType) As Integer
    ''' <summary>
    ''' The real IAMStreamConfig also has GetNumberOfCapabilities and GetStreamCaps after GetFormat,
    ''' and this stub stops here.
    ''' </summary>
    <PreserveSig> Function GetFormat(<Out, MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(DsMarshaler))> ByRef pmt As AMMediaType) As Integer
End Interface

<ComImport, Guid("31EFAC30-515C-11d0-A9AA-00AA0061BE93"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IKsPropertySet
    Sub [Set]()
    ''' <summary>
    ''' The real IKsPropertySet gives Set parameters and ends with QuerySupported; here Set takes
    ''' none and QuerySupported is absent.
    ''' </summary>
    <PreserveSig> Function [Get](ByRef guidPropSet As Guid, dwPropID As Integer, pInstanceData As IntPtr, cbInstanceData As Integer, pPropData As IntPtr, cbPropData As Integer, <Out> ByRef pcbReturned As Integer) As Integer
End Interface

<ComImport, Guid("B196B28B-BAB4-101A-B69C-00AA00341D07"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ISpecifyPropertyPages
    <PreserveSig> Function GetPages(<Out> ByRef pPages As DsCAUUID) As Integer
End Interface

<ComImport, Guid("55272A00-42CB-11CE-8135-00AA004BB851"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IPropertyBag
    ''' <summary>
    ''' The real IPropertyBag also has Write, but only Read is declared here.
    ''' </summary>
    <PreserveSig> Function Read(<MarshalAs(UnmanagedType.LPWStr)> pszPropName As String, <Out, MarshalAs(UnmanagedType.Struct)> ByRef pVar As Object, pErrorLog As IntPtr) As Integer
End Interface

Public Enum PinDirection
    Input
    Output
End Enum

' A structure passed by reference: Mono does not copy an [Out] class back from a COM call.
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Public Structure PinInfo
    ' The filter's IBaseFilter pointer, AddRef'd: FreePinInfo releases it.
    Public filter As IntPtr
    Public dir As PinDirection
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public name As String
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Class AMMediaType
    Public majorType As Guid
    Public subType As Guid
    <MarshalAs(UnmanagedType.Bool)> Public fixedSizeSamples As Boolean
    <MarshalAs(UnmanagedType.Bool)> Public temporalCompression As Boolean
    Public sampleSize As Integer
    Public formatType As Guid
    Public unkPtr As IntPtr
    Public formatSize As Integer
    Public formatPtr As IntPtr
End Class

<StructLayout(LayoutKind.Sequential)>
Public Structure DsRect
    Public left, top, right, bottom As Integer
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure BitmapInfoHeader
    Public Size, Width, Height As Integer
    Public Planes, BitCount As Short
    Public Compression, ImageSize, XPelsPerMeter, YPelsPerMeter, ClrUsed, ClrImportant As Integer
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Class VideoInfoHeader
    Public SrcRect, TargetRect As DsRect
    Public BitRate, BitErrorRate As Integer
    Public AvgTimePerFrame As Long
    Public BmiHeader As BitmapInfoHeader
End Class

<StructLayout(LayoutKind.Sequential)>
Public Structure DsCAUUID
    Public cElems As Integer
    Public pElems As IntPtr
End Structure

Public Class FilterCategory
    ''' <summary>
    ''' Only three of the library's filter categories are given here.
    ''' </summary>
    Public Shared ReadOnly VideoInputDevice As New Guid("860BB310-5D01-11d0-BD3B-00A0C911CE86")
    Public Shared ReadOnly VideoCompressorCategory As New Guid("33d9a760-90c8-11d0-bd43-00a0c911ce86")
    Public Shared ReadOnly AudioCompressorCategory As New Guid("33d9a761-90c8-11d0-bd43-00a0c911ce86")
End Class

Public Class PinCategory
    Public Shared ReadOnly Capture As New Guid("fb6c4281-0353-11d1-905f-0000c0cc16ba")
    Public Shared ReadOnly Preview As New Guid("fb6c4282-0353-11d1-905f-0000c0cc16ba")
End Class

Public Class FormatType
    Public Shared ReadOnly VideoInfo As New Guid("05589f80-c356-11ce-bf01-00aa0055595a")
End Class

Public Class DsError
    ' Throws for a failing HRESULT only: S_FALSE passes.
    Public Shared Sub ThrowExceptionForHR(hr As Integer)
        If hr < 0 Then Marshal.ThrowExceptionForHR(hr)
    End Sub
End Class

Public Class DsUtils
    Shared ReadOnly PinPropertySet As New Guid("9b00f101-1567-11d1-b3f1-00aa003761c5")

    ' The pin's category, property 0 of the pin property set.
    Public Shared Function GetPinCategory(pPin As IPin) As Guid
        Dim data = Marshal.AllocCoTaskMem(16), returned As Integer
        Try
            DsError.ThrowExceptionForHR(CType(pPin, IKsPropertySet).Get(PinPropertySet, 0, IntPtr.Zero, 0, data, 16, returned))
            Return Marshal.PtrToStructure(Of Guid)(data)
        Finally
            Marshal.FreeCoTaskMem(data)
        End Try
    End Function

    Public Shared Sub FreePinInfo(pinfo As PinInfo)
        If pinfo.filter <> IntPtr.Zero Then Marshal.Release(pinfo.filter)
    End Sub

    Public Shared Sub FreeAMMediaType(mediaType As AMMediaType)
        If mediaType.formatPtr <> IntPtr.Zero Then Marshal.FreeCoTaskMem(mediaType.formatPtr)
        If mediaType.unkPtr <> IntPtr.Zero Then Marshal.Release(mediaType.unkPtr)
        mediaType.formatSize = 0
        mediaType.formatPtr = IntPtr.Zero
        mediaType.unkPtr = IntPtr.Zero
    End Sub
End Class

Public Class DsFindPin
    ' The index-th pin of that category, or Nothing; the other pins are released.
    Public Shared Function ByCategory(vSource As IBaseFilter, category As Guid, iIndex As Integer) As IPin
        Dim pEnum As IEnumPins = Nothing, pins(0) As IPin
        DsError.ThrowExceptionForHR(vSource.EnumPins(pEnum))
        Try
            While pEnum.Next(1, pins, IntPtr.Zero) = 0
                If DsUtils.GetPinCategory(pins(0)) = category Then
                    If iIndex = 0 Then Return pins(0)
                    iIndex -= 1
                End If
                Marshal.ReleaseComObject(pins(0))
            End While
            Return Nothing
        Finally
            Marshal.ReleaseComObject(pEnum)
        End Try
    End Function
End Class

' Passes by pointer what the runtime here cannot: an AM_MEDIA_TYPE (a copy of the one SetFormat is
' given; the one GetFormat hands back, copied into a new AMMediaType, its format block going with
' it) and the arrays that IEnumPins.Next and IEnumMediaTypes.Next fill, where each pointer handed
' back becomes a new element of the caller's array: an IPin, or an AMMediaType copied likewise.
Public Class DsMarshaler
    Implements ICustomMarshaler
    ' The caller's array while one is passed.
    Dim Target As Array

    Public Shared Function GetInstance(cookie As String) As ICustomMarshaler
        Return New DsMarshaler
    End Function

    Public Function MarshalManagedToNative(ManagedObj As Object) As IntPtr Implements ICustomMarshaler.MarshalManagedToNative
        Target = TryCast(ManagedObj, Array)
        If Target Is Nothing Then
            Dim mediaType = Marshal.AllocCoTaskMem(Marshal.SizeOf(ManagedObj))
            Marshal.StructureToPtr(ManagedObj, mediaType, False)
            Return mediaType
        End If
        Dim p = Marshal.AllocCoTaskMem(Target.Length * IntPtr.Size)
        For i = 0 To Target.Length - 1
            Marshal.WriteIntPtr(p, i * IntPtr.Size, IntPtr.Zero)
        Next
        Return p
    End Function

    Public Function MarshalNativeToManaged(pNativeData As IntPtr) As Object Implements ICustomMarshaler.MarshalNativeToManaged
        If Target Is Nothing Then Return Marshal.PtrToStructure(Of AMMediaType)(pNativeData)
        For i = 0 To Target.Length - 1
            Dim item = Marshal.ReadIntPtr(pNativeData, i * IntPtr.Size)
            If item = IntPtr.Zero Then
            ElseIf TypeOf Target Is AMMediaType() Then
                Target.SetValue(Marshal.PtrToStructure(Of AMMediaType)(item), i)
                Marshal.FreeCoTaskMem(item)
            Else
                Target.SetValue(CType(Marshal.GetObjectForIUnknown(item), IPin), i)
                Marshal.Release(item)
            End If
        Next
        Return Target
    End Function

    Public Sub CleanUpNativeData(pNativeData As IntPtr) Implements ICustomMarshaler.CleanUpNativeData
        Marshal.FreeCoTaskMem(pNativeData)
        Target = Nothing
    End Sub

    Public Sub CleanUpManagedData(ManagedObj As Object) Implements ICustomMarshaler.CleanUpManagedData
    End Sub

    Public Function GetNativeDataSize() As Integer Implements ICustomMarshaler.GetNativeDataSize
        Return -1
    End Function
End Class
