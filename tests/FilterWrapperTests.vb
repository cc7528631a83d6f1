' The library's jobs, each on a stand-in device (stubs/CaptureDevice) through
' DShow_FilterWrapperObject as a caller uses it. A WinForms timer, which ticks inside the modal
' loop, works the dialogs and closes the message boxes.
Imports System.Windows.Forms
Imports StandIn

''' <summary>
''' Plays the caller's root: the wrapper writes the media type chosen in the resolution dialog to
''' _SaveBMI. Passing Nothing instead of a root makes the constructor throw, as the first test
''' checks.
''' </summary>
Public Class Root
    Public _SaveBMI As Object
End Class

Public Class FilterWrapperTests
    ''' <summary>
    ''' Three formats, so the resolution dialog lists four entries: the current one first, then
    ''' these rows in order. The 16-bit row sets the chosen format apart from the others.
    ''' </summary>
    Shared ReadOnly Formats As Integer(,) = {{640, 480, 24}, {320, 240, 16}, {1280, 720, 24}}
    Shared ReadOnly Pages As Guid() = {New Guid("b0e5a1f2-6c1d-4c59-9a57-2f0f2f6d3a11"), New Guid("b0e5a1f2-6c1d-4c59-9a57-2f0f2f6d3a12")}
    ''' <summary>
    ''' Holds every form the timer has handed out, across all Working calls of one test, which is
    ''' why tests clear it between checks that count forms.
    ''' </summary>
    ReadOnly Shown As New List(Of Form)

    Shared Function Wrap(name As String, formats As Integer(,), ParamArray pages() As Guid) As DShow_FilterWrapperObject
        Return New DShow_FilterWrapperObject(0, CaptureDevice.Create(name, formats, 0, pages), FilterCategory.VideoInputDevice, New Root)
    End Function

    ' Runs the job while each form that opens is handed to work once; Shown lists them.
    Function Working(work As Action(Of Form), job As Func(Of Boolean)) As Boolean
        ' A WinForms timer ticks only while a message loop runs, so work is reached while the job
        ' sits in a modal dialog. Using stops the timer once the job returns, so no tick reaches
        ' the next call.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' ToList takes a snapshot first, because work may close a form and change
                    ' OpenForms during the loop. Except(Shown) keeps a form from being worked
                    ' twice on later ticks.
                    For Each form In Application.OpenForms.Cast(Of Form).Except(Shown).ToList
                        Shown.Add(form)
                        work(form)
                    Next
                End Sub
            timer.Start()
            Return job()
        End Using
    End Function

    Shared Sub CloseForm(form As Form)
        form.Close()
    End Sub

    ' Works the resolution dialog: selects an entry and presses a button.
    Shared Function Choose(index As Integer, button As String) As Action(Of Form)
        Return Sub(form)
                   ' Entry 0 is the current format, so index n picks the device's row n-1.
                   ' ButtonOK then stores that entry's media type in the dialog's Tag.
                   CType(form.Controls("ComboBox1"), ComboBox).SelectedIndex = index
                   CType(form.Controls(button), Button).PerformClick()
               End Sub
    End Function

    <Fact>
    Sub WrappingReadsTheNameAndKeepsMonikerAndCategory()
        Dim camera = CaptureDevice.Create("Webcam", Formats, 0)
        Dim device As New DShow_FilterWrapperObject(0, camera, FilterCategory.VideoInputDevice, New Root)
        Assert.Equal("Webcam", device.getDescription)
        Assert.Same(camera, device.getMoniker)
        Assert.Equal(FilterCategory.VideoInputDevice, device.TypeOf_RefMoniker)
        Assert.Equal("Not Supported", Wrap(Nothing, Formats).getDescription)
        Assert.Throws(Of Exception)(Function() New DShow_FilterWrapperObject(0, camera, FilterCategory.VideoInputDevice, Nothing))
    End Sub

    <Fact>
    Sub GetCapturePinGivesTheCaptureOutputPinOrNothing()
        Dim pin = Wrap("Webcam", Formats).GetCapturePIN, info As New PinInfo
        pin.QueryPinInfo(info)
        DsUtils.FreePinInfo(info)
        Assert.Equal(PinDirection.Output, info.dir)
        Assert.Equal(PinCategory.Capture, DsUtils.GetPinCategory(pin))
        Assert.Null(Wrap("Webcam", New Integer(,) {}).GetCapturePIN)
    End Sub

    <Fact>
    Sub GetCurrentVideoResGivesTheCurrentFormat()
        ' Row 0 is current and reads as width x height @ bit count.
        Assert.Equal("640x480@24", Wrap("Webcam", Formats).GetCurrentVideoRes)
    End Sub

    <Fact>
    Sub ResolutionDialogAppliesOnlyWhatIsChosen()
        Dim root As New Root, device As New DShow_FilterWrapperObject(0, CaptureDevice.Create("Webcam", Formats, 0), FilterCategory.VideoInputDevice, root)
        Dim listed As Integer
        Assert.True(Working(Sub(form)
                                listed = CType(form.Controls("ComboBox1"), ComboBox).Items.Count
                                Choose(2, "ButtonOK")(form)
                            End Sub, Function() device.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_SetResolutionDialog, Guid.Empty)))
        ' The current format, then each of the pin's formats.
        Assert.Equal(4, listed)
        ' Entry 2 is the second row, 320x240 at 16 bits, because entry 0 repeats the current
        ' format.
        Assert.Equal("320x240@16", device.GetCurrentVideoRes)
        Dim chosen = root._SaveBMI
        Assert.Equal(320, Marshal.PtrToStructure(Of VideoInfoHeader)(chosen.formatPtr).BmiHeader.Width)

        ' Cancel on entry 3 must leave both the device's format and the root's stored media type
        ' untouched.
        Working(Choose(3, "ButtonCancel"), Function() device.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_SetResolutionDialog, Guid.Empty))
        Assert.Equal("320x240@16", device.GetCurrentVideoRes)
        Assert.Same(chosen, root._SaveBMI)

        ' Entry 0 is the current format, which must still have its format block when applied.
        Assert.True(Working(Choose(0, "ButtonOK"), Function() device.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_SetResolutionDialog, Guid.Empty)))
        Assert.Equal("320x240@16", device.GetCurrentVideoRes)
        Assert.NotSame(chosen, root._SaveBMI)
        ' The root keeps the chosen media type with its format block.
        Assert.Equal(320, Marshal.PtrToStructure(Of VideoInfoHeader)(root._SaveBMI.formatPtr).BmiHeader.Width)
    End Sub

    <Fact>
    Sub PropertyPagesOpenForAFilterWithPages()
        Dim device = Wrap("Webcam", Formats, Pages)
        ' Both codes open the property pages and return True without any WinForms form appearing,
        ' so Shown stays empty.
        Assert.True(Working(AddressOf CloseForm, Function() device.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_DriverSpecificDialog, FilterCategory.VideoInputDevice)))
        Assert.True(Working(AddressOf CloseForm, Function() device.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_AudioMixerDriverSpecificDialog, Guid.Empty)))
        Assert.Empty(Shown)
    End Sub

    <Fact>
    Sub PropertyPagesOfCompressorsOnlyForTheNamedOnes()
        Dim unknown = Wrap("Codec sconosciuto", Formats, Pages)
        ' An unrecognised name under the video compressor category is refused: the call returns
        ' False and one form appears, which CloseForm closes.
        Assert.False(Working(AddressOf CloseForm, Function() unknown.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_DriverSpecificDialog, FilterCategory.VideoCompressorCategory)))
        Assert.Single(Shown)
        Shown.Clear()
        ' A name the wrapper recognises passes the compressor check and opens the pages.
        Assert.True(Working(AddressOf CloseForm, Function() Wrap("Xvid MPEG-4 Codec", Formats, Pages).ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_DriverSpecificDialog, FilterCategory.VideoCompressorCategory)))
        ' Code 2 reaches the property pages without the compressor check.
        Assert.True(Working(AddressOf CloseForm, Function() unknown.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_AudioMixerDriverSpecificDialog, FilterCategory.VideoCompressorCategory)))
        Assert.Empty(Shown)
    End Sub

    <Fact>
    Sub PropertyPagesOfAFilterWithoutPagesAreRefused()
        Dim device = Wrap("Webcam", Formats)
        ' Without ISpecifyPropertyPages on the filter, the call returns False after showing one
        ' form.
        Assert.False(Working(AddressOf CloseForm, Function() device.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_DriverSpecificDialog, FilterCategory.VideoInputDevice)))
        Assert.Single(Shown)
        ' The wrapper keeps its moniker.
        Assert.Equal("640x480@24", device.GetCurrentVideoRes)
    End Sub

    <Fact>
    Sub DisposeForgetsTheDevice()
        Dim device = Wrap("Webcam", Formats)
        device.Dispose()
        ' Dispose drops the device, so getDescription then gives Nothing rather than the name.
        Assert.Null(device.getDescription)
    End Sub
End Class
