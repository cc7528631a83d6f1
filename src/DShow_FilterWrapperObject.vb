' Wraps one DirectShow device moniker so that a caller can read its friendly name, find its output
' capture pin, read its current video format, pick and apply a capture resolution, and open the
' filter's own property pages. The constructor reads the name once. Every other operation binds a
' fresh IBaseFilter from the stored moniker and releases it before returning. ConfigureResolution
' hands the chosen media type to the root object passed to the constructor, and Dispose releases
' the moniker. Dispose therefore has to be the last call made on an instance. The module-level
' FindPin runs the same pin search as GetCapturePIN, but on a filter the caller supplies and with
' a caller-chosen direction and category.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

#Region "pInvoke"

Module pInvoke
    '''<summary>
    '''Creates property frame.
    '''</summary>
    <System.Runtime.InteropServices.DllImportAttribute("oleaut32", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="OleCreatePropertyFrame")> _
    Public Function OleCreatePropertyFrame(ByVal hwndOwner As System.IntPtr, ByVal x As Integer, ByVal y As Integer, <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpszCaption As String, ByVal cObject As Integer, <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> ByRef ppUnk As Object, ByVal cPage As Integer, ByVal cPageClsID As System.IntPtr, ByVal lcid As Integer, ByVal dwReserved As Integer, ByVal pwReserved As System.IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Returns the first pin of _filter whose direction equals PinDir and whose category equals
    ''' PinType, or Nothing if no pin matches. The returned pin is not released here, so the caller
    ''' owns it. The ByRef arguments are only read.
    ''' </summary>
    Public Function FindPin(ByRef _filter As IBaseFilter, ByRef PinDir As PinDirection, ByRef PinType As Guid) As IPin
        Dim i As IntPtr
        Dim hr As Integer = 0
        Dim pEnum As IEnumPins = Nothing
        Dim pPin(0) As IPin
        Dim pinfo As PinInfo = New PinInfo()
        Dim pinout As IPin = Nothing

        hr = _filter.EnumPins(pEnum)
        DsError.ThrowExceptionForHR(hr)

        While True
            ' Asks for one pin at a time. Next returns 0 while it hands back a pin and 1 once the
            ' enumeration is exhausted, and any nonzero value ends the loop.
            hr = pEnum.Next(1, pPin, i)
            If hr <> 0 Then Exit While
            pPin(0).QueryPinInfo(pinfo)
            If pinfo.dir = PinDir Then
                If DsUtils.GetPinCategory(pPin(0)) = PinType Then
                    pinout = pPin(0)
                End If
            End If
            ' QueryPinInfo places an owning-filter reference in pinfo, so it is freed on every
            ' pass, whether or not the pin matched.
            DsUtils.FreePinInfo(pinfo)
            ' A pin that did not match is released at once. A matching pin is kept alive and the
            ' loop stops.
            If IsNothing(pinout) Then
                Marshal.ReleaseComObject(pPin(0))
            Else
                Exit While
            End If
        End While
        ' After a match hr is 0, and at the end of the pins it is 1; neither value throws. Only a
        ' failure code returned by Next is raised here.
        DsError.ThrowExceptionForHR(hr)
        ' Releasing COM Pointers
        Marshal.ReleaseComObject(pEnum)
        ' Only empties the array slot; the returned pin keeps its reference.
        Array.Clear(pPin, 0, pPin.Length)
        Return pinout
    End Function

End Module
#End Region '"pInvoke"

Public NotInheritable Class DShow_FilterWrapperObject
    ''' <summary>
    ''' Dialog selectors for ConfigureDevice. The value 1 opens the resolution picker, and 0 applies
    ''' a name check to compressor categories before showing the property pages. Any other value, 2
    ''' included, goes straight to the property pages.
    ''' </summary>
    Public Const CDialog_Type_SetResolutionDialog As Integer = 1
    Public Const CDialog_Type_DriverSpecificDialog As Integer = 0
    Public Const CDialog_Type_AudioMixerDriverSpecificDialog As Integer = 2

    Dim _
        DeviceID As Integer,
        Ref_Moniker As IMoniker,
        _TypeOf_RefMoniker As Guid

    ''' <summary>
    ''' Used late-bound. When a resolution is applied, ConfigureResolution writes the chosen media
    ''' type into its _SaveBMI member, so any root object passed in needs that member.
    ''' </summary>
    Public _MyRoot As Object

    Dim DeviceDescription As String

    Public ReadOnly Property TypeOf_RefMoniker As Guid
        Get
            Return _TypeOf_RefMoniker
        End Get
    End Property

    Public Function getMoniker() As IMoniker
        Return Ref_Moniker
    End Function

    Public Function getDescription() As String
        Return DeviceDescription
    End Function

    ''' <summary>
    ''' Applies FindPin's search to this device's own filter, with the direction fixed to output and
    ''' the category to capture. The result is the first such pin, or Nothing, and the caller owns
    ''' the returned pin.
    ''' </summary>
    Public Function GetCapturePIN() As IPin
        Dim i As IntPtr
        Dim hr As Integer
        Dim _FilterInterface As IBaseFilter = Nothing
        Dim pEnum As IEnumPins = Nothing
        Dim pPin(0) As IPin
        Dim pinfo As New PinInfo
        Dim pinout As IPin = Nothing

        Try
            ' Any binding failure is replaced by a generic Exception, so the original HRESULT is
            ' not passed on to the caller.
            Ref_Moniker.BindToObject(Nothing, Nothing, GetType(IBaseFilter).GUID, _FilterInterface)
        Catch
            Throw New Exception("Non è stato possibile effettuare il Binding tra Moniker e oggetto IBaseFilter. Il Moniker non è di tipo valido")
        End Try

        hr = _FilterInterface.EnumPins(pEnum)
        DsError.ThrowExceptionForHR(hr)

        While True
            hr = pEnum.Next(1, pPin, i)
            If hr <> 0 Then Exit While
            pPin(0).QueryPinInfo(pinfo)
            If pinfo.dir = PinDirection.Output Then
                If DsUtils.GetPinCategory(pPin(0)) = PinCategory.Capture Then
                    pinout = pPin(0)
                End If
            End If
            DsUtils.FreePinInfo(pinfo)
            If IsNothing(pinout) Then
                Marshal.ReleaseComObject(pPin(0))
            Else
                Exit While
            End If
        End While

        DsError.ThrowExceptionForHR(hr)
        Marshal.ReleaseComObject(pEnum)
        Array.Clear(pPin, 0, pPin.Length)
        ' The bound filter is released before returning, but the pin it produced still holds its
        ' own reference.
        Marshal.ReleaseComObject(_FilterInterface)

        Return pinout
    End Function

    ''' <summary>
    ''' Throws when MyRoot is Nothing. A failure in BindToStorage is not caught and escapes the
    ''' constructor; only the read of FriendlyName is guarded.
    ''' </summary>
    Public Sub New(ByVal HardwareIndex As Integer, ByRef HardwareMoniker As IMoniker, ByRef typeOfMoniker As Guid, ByRef MyRoot As Object)
        If IsNothing(MyRoot) Then Throw New Exception("Non è possibile istanziare la classe senza un gestore di hardware passato come argomento.")
        _MyRoot = MyRoot
        Me.DeviceID = HardwareIndex
        Me.Ref_Moniker = HardwareMoniker
        Me._TypeOf_RefMoniker = typeOfMoniker

        Dim hr As Integer
        Dim pbag As IPropertyBag = Nothing

        HardwareMoniker.BindToStorage(Nothing, Nothing, GetType(IPropertyBag).GUID, pbag)
        Try
            ' If the property bag has no FriendlyName or the read fails, the description becomes
            ' "Not Supported". That text then fails every name check in ConfigureDevice.
            hr = pbag.Read("FriendlyName", Me.DeviceDescription, Nothing)
            DsError.ThrowExceptionForHR(hr)
        Catch
            'If we get here, we failed to get the property so
            'default to a custom name.
            Me.DeviceDescription = "Not Supported"
        End Try

        Marshal.ReleaseComObject(pbag)
    End Sub

    ''' <summary>
    ''' Releases the moniker that all the other methods bind through, then clears the ID and
    ''' description and forces a garbage collection.
    ''' </summary>
    Public Sub Dispose()
        Marshal.ReleaseComObject(Ref_Moniker)
        Me.DeviceID = -1
        Me.DeviceDescription = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Reads the current format of the first capture pin and returns it as Width x Height @
    ''' BitCount. A 640 by 480 format at 24 bits gives "640x480@24".
    ''' </summary>
    Public Function GetCurrentVideoRes() As String
        Dim hr As Integer = 0
        'init neccessary interface and structure
        Dim _BaseFilter As IBaseFilter = Nothing
        Dim pConfig As IAMStreamConfig = Nothing
        Dim Vih As New VideoInfoHeader
        Dim pMediaType As New AMMediaType
        Dim ResolutionLabel As String

        ' init filter&pin interface with Moniker Object
        Ref_Moniker.BindToObject(Nothing, Nothing, GetType(IBaseFilter).GUID, _BaseFilter)
        ' The pin is cast to IAMStreamConfig, so the cast throws if the first capture pin lacks
        ' that interface.
        pConfig = CType(DsFindPin.ByCategory(_BaseFilter, PinCategory.Capture, 0), IAMStreamConfig)
        'Now get the media type
        hr = pConfig.GetFormat(pMediaType) 'Try to perform the GetFormat method
        DsError.ThrowExceptionForHR(hr)

        ' The format block is read as a VIDEOINFOHEADER without checking formatType first.
        Marshal.PtrToStructure(pMediaType.formatPtr, Vih)

        'Clean
        ResolutionLabel = CStr(Vih.BmiHeader.Width) & "x" & CStr(Vih.BmiHeader.Height) & "@" & CStr(Vih.BmiHeader.BitCount)
        Marshal.ReleaseComObject(_BaseFilter)
        Marshal.ReleaseComObject(pConfig)
        DsUtils.FreeAMMediaType(pMediaType)

        Vih = Nothing

        'Return the Current Video Resolution in WidthxHeight@BitCount Format
        Return ResolutionLabel

    End Function

    ''' <summary>
    ''' Fills a CapturePinConfig dialog with the current format and every VideoInfo format that the
    ''' capture pin lists. If the user confirms and the dialog's Tag is set, that media type is
    ''' applied with SetFormat. It always returns True, and errors surface as exceptions.
    ''' </summary>
    Private Function ConfigureResolution() As Boolean
        Dim i As IntPtr
        Dim hr As Integer = 0
        'init neccessary interface and structure
        Dim _BaseFilter As IBaseFilter = Nothing
        Dim _CapturePin As IPin = Nothing
        Dim pConfig As IAMStreamConfig = Nothing
        Dim Vih As New VideoInfoHeader
        Dim tmpMediaType(0) As AMMediaType
        Dim pMediaType As New AMMediaType
        Dim pEnum As IEnumMediaTypes = Nothing

        ' init filter&pin interface with Moniker Object
        Ref_Moniker.BindToObject(Nothing, Nothing, GetType(IBaseFilter).GUID, _BaseFilter)
        pConfig = CType(DsFindPin.ByCategory(_BaseFilter, PinCategory.Capture, 0), IAMStreamConfig)
        'Now get the media type
        hr = pConfig.GetFormat(pMediaType) 'Try to perform the GetFormat method
        DsError.ThrowExceptionForHR(hr)

        Marshal.PtrToStructure(pMediaType.formatPtr, Vih)

        ' Entry 0 of the combo box and key 0 of dictM are always the current format. Each
        ' enumerated format is added after it, and its key is the index of its combo box item.
        Dim fCDialog As New CapturePinConfig
        fCDialog.ComboBox1.Text = "(" & Vih.BmiHeader.Width & "x" & Vih.BmiHeader.Height & ") => " & Vih.BmiHeader.BitCount & " bit deepth"
        fCDialog.ComboBox1.Items.Add("(" & Vih.BmiHeader.Width & "x" & Vih.BmiHeader.Height & ") => " & Vih.BmiHeader.BitCount & " bit deepth")
        fCDialog.dictM.Add(fCDialog.ComboBox1.Items.Count - 1, pMediaType)

        'At this point pConfig was used to obtain current pin Width e Height.
        'pConfig will be used to load Pin format collection into fCDialog object. Return values to GetResMediatype are converted to string into fCDialog Combobox collection.
        'pMediaType is already set with the current value.

        'Now start enum all supported media type
        _CapturePin = DsFindPin.ByCategory(_BaseFilter, PinCategory.Capture, 0)
        ' The capture pin is looked up a second time, this time as an IPin, so that its media
        ' types can be listed.
        hr = _CapturePin.EnumMediaTypes(pEnum)
        DsError.ThrowExceptionForHR(hr)

        While True
            hr = pEnum.Next(1, tmpMediaType, i)
            ' The loop stops only on 1, which marks the end of the enumeration.
            If hr = 1 Then Exit While
            ' Formats that are not VideoInfo are freed at once and never reach the dialog or
            ' dictM.
            If tmpMediaType(0).formatType = FormatType.VideoInfo Then
                Marshal.PtrToStructure(tmpMediaType(0).formatPtr, Vih)
                fCDialog.ComboBox1.Items.Add("(" & Vih.BmiHeader.Width & "x" & Vih.BmiHeader.Height & ") => " & Vih.BmiHeader.BitCount & " bit deepth")
                fCDialog.dictM.Add(fCDialog.ComboBox1.Items.Count - 1, tmpMediaType(0))
            Else
                DsUtils.FreeAMMediaType(tmpMediaType(0))
            End If
        End While

        ' The Tag is stored on the root before SetFormat is called, so the root keeps it even when
        ' SetFormat throws.
        If fCDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            If Not IsNothing(fCDialog.Tag) Then
                _MyRoot._SaveBMI = fCDialog.Tag
                hr = pConfig.SetFormat(fCDialog.Tag)
                DsError.ThrowExceptionForHR(hr)
            End If
        End If

        'Clean
        Marshal.ReleaseComObject(_BaseFilter)
        Marshal.ReleaseComObject(pConfig)
        Marshal.ReleaseComObject(_CapturePin)
        ' The listed media types are freed, but the one stored on the root object.
        For Each mt As AMMediaType In fCDialog.dictM.Values
            ' Every media type kept in dictM is freed except the one that is also the dialog's
            ' Tag. The root still refers to that one through _SaveBMI.
            If Not mt Is fCDialog.Tag Then DsUtils.FreeAMMediaType(mt)
        Next

        Vih = Nothing
        Marshal.ReleaseComObject(pEnum)
        ' Clear Media type array
        Array.Clear(tmpMediaType, 0, tmpMediaType.Length)
        tmpMediaType = Nothing
        Return True
    End Function

#Region "Configure Dataset"
    ' Configure the DataSet for registered device
    ' Return TRUE if the device has successfully been configured. FALSE is not genericly created like DV Video Encoder Filter
    Public Function ConfigureDevice(ByVal CDialogType As Integer, ByVal TypeOfHardware As System.Guid) As Boolean

        ' Resolution requests go to ConfigureResolution and skip all the property-page handling
        ' below.
        If CDialogType = DShow_FilterWrapperObject.CDialog_Type_SetResolutionDialog Then
            ' Vai alla configurazione della risoluzione
            Return Me.ConfigureResolution
        End If

        ' Controllo dei filtri Generici
        If CDialogType = DShow_FilterWrapperObject.CDialog_Type_DriverSpecificDialog Then
            ' With selector 0, a video or audio compressor goes on only if its lowercased
            ' description contains one of the five listed names. Any other compressor gets an
            ' information box and False, and devices outside these two categories skip the check.
            If (TypeOfHardware = FilterCategory.VideoCompressorCategory) Or (TypeOfHardware = FilterCategory.AudioCompressorCategory) Then
                If LCase(Me.DeviceDescription).Contains("dv video encoder") Then
                ElseIf LCase(Me.DeviceDescription).Contains("divx 6.9.2") Then
                ElseIf LCase(Me.DeviceDescription).Contains("xvid") Then
                ElseIf LCase(Me.DeviceDescription).Contains("lame") Then
                ElseIf Not LCase(Me.DeviceDescription).Contains("ffdshow video codec") Then
                    MsgBox("Il filtro selezionato non può essere configurato.", MsgBoxStyle.Information)
                    Return False
                End If
            End If
        End If

        'init neccessary interface and structure
        Dim _PropertyPages As ISpecifyPropertyPages = Nothing
        Dim ObjectPointer As Object = Nothing
        Dim _BaseFilter As IBaseFilter = Nothing
        Dim pCaGuid As DsCAUUID = Nothing
        Dim hr As Integer
        Dim sTime As Date

        ' init filter&pin interface with Moniker Object
        Try
            ' Each of the three binds that follow answers a failure with False. The ones that fail
            ' after an earlier bind has succeeded first release the interfaces obtained so far.
            Me.Ref_Moniker.BindToObject(Nothing, Nothing, GetType(IBaseFilter).GUID, _BaseFilter)
        Catch
            MsgBox("Il filtro selezionato è compatibile. Se si tratta di un filtro appartenente al Microsoft Media SDK visitare il sito www.msdn.com per informazioni sull'attivazione.", MsgBoxStyle.Information)
            Return False
        End Try


        Try
            Me.Ref_Moniker.BindToObject(Nothing, Nothing, GetType(ISpecifyPropertyPages).GUID, _PropertyPages)
        Catch
            ' Releasing COM Pointers
            Marshal.ReleaseComObject(_BaseFilter)
            MsgBox("Il filtro selezionato non ha opzioni configurabili.", MsgBoxStyle.Information)
            Return False
        End Try
        Try
            ' This is the IUnknown IID. The plain object pointer is what OleCreatePropertyFrame
            ' takes as its single object (cObject = 1).
            Me.Ref_Moniker.BindToObject(Nothing, Nothing, New Guid("{00000000-0000-0000-C000-000000000046}"), ObjectPointer)
        Catch
            ' Releasing COM Pointers
            Marshal.ReleaseComObject(_BaseFilter)
            Marshal.ReleaseComObject(_PropertyPages)
            Return False
        End Try

        ' Show the dialog to update the the User Interface Element 
        hr = _PropertyPages.GetPages(pCaGuid)
        ' GetPages has filled pCaGuid with a count and a CoTaskMem array of property-page CLSIDs.
        ' That array is freed only after the frame closes.
        DsError.ThrowExceptionForHR(hr)

        ' Release unmanaged code
        Marshal.ReleaseComObject(_PropertyPages)

        sTime = Date.Now
        ' Spins until DateDiff reports one second, and the calling thread is blocked for that
        ' whole time.
        While DateDiff(DateInterval.Second, sTime, Date.Now) < 1 'Wait at least 1 second
        End While

        Try
            ' The frame is modal with no owner window, and the call returns only after the user
            ' closes it. A failure HRESULT leads to the message box and False.
            hr = OleCreatePropertyFrame(IntPtr.Zero, 0, 0, "dspec-setting", 1, ObjectPointer, pCaGuid.cElems, pCaGuid.pElems, 0, 0, IntPtr.Zero)
            DsError.ThrowExceptionForHR(hr)
        Catch
            MsgBox("Il filtro selezionato è compatibile. Se si tratta di un filtro appartenente al Microsoft Media SDK visitare il sito www.msdn.com per informazioni sull'attivazione.", MsgBoxStyle.Information)
            Return False
        End Try

        'cleaning delle allocazioni precedenti
        Marshal.FreeCoTaskMem(pCaGuid.pElems)
        ' Releases the page CLSID array and the object references taken above, now that the frame
        ' is closed.
        Marshal.ReleaseComObject(ObjectPointer)
        pCaGuid.pElems = Nothing
        pCaGuid = Nothing
        Marshal.ReleaseComObject(_BaseFilter)
        System.GC.Collect()

        Return True
    End Function
#End Region


End Class
