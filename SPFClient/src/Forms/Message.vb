' Shows message boxes by wrapping System.Windows.Forms.MessageBox, with text that comes from
' numbered resource strings, optionally filled with string parameters. MessageDialog holds the
' shared Show overloads. Those given a parameter array build their text through CreateMessage,
' those given only a number fetch it through GetText, and every overload with a caption flag gets
' its title from GetCaption. MessageDialogProvider exposes the same calls as instance methods of
' IMessageDialogProvider, each forwarding its arguments unchanged to the matching MessageDialog
' overload, and GetMessageDialogProvider hands out such an instance. No state is kept anywhere, so
' calls need no particular order, and each returns the DialogResult of the button the user
' pressed.
Namespace Forms
''' <summary>
''' Instance face of MessageDialog with no fields of its own, so code can hold an
''' IMessageDialogProvider instead of calling shared methods and can be handed another
''' implementation of that interface. Its parameter arrays are ordinary arrays, not ParamArray, so
''' callers must build the array themselves even for a single value.
''' </summary>
Public Class MessageDialogProvider

    Implements IMessageDialogProvider

#Region " Methods "

    ''' <summary>
    ''' Lands on the MessageDialog overload taking a number, a caption flag and parameters, which
    ''' shows the filled text with MessageBox's default OK button and no icon.
    ''' </summary>
    Function Show(ByVal pintNumber As Integer, _
          ByVal pblnIncludeCaption As Boolean, _
          ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pintNumber, pblnIncludeCaption, pstrParamArray)
    End Function


    ''' <summary>
    ''' Reaches the overload that adds a button set but no icon; the returned DialogResult names
    ''' which of those buttons closed the box.
    ''' </summary>
    Function Show(ByVal pintNumber As Integer, _
                  ByVal pblnIncludeCaption As Boolean, _
                  ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, _
                  ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pintNumber, pblnIncludeCaption, ptypButtons, pstrParamArray)
    End Function


    ''' <summary>
    ''' With no parameter array, this resolves to the overload that reads its text through GetText,
    ''' so no parameters reach the lookup. Example: Show(5, False, MessageBoxButtons.YesNo,
    ''' MessageBoxIcon.Question) shows resource 5 under an empty title and returns DialogResult.Yes
    ''' or DialogResult.No.
    ''' </summary>
    Function Show(ByVal pintNumber As Integer, _
                  ByVal pblnIncludeCaption As Boolean, _
                  ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, _
                  ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pintNumber, pblnIncludeCaption, ptypButtons, ptypIcon)
    End Function


    ''' <summary>
    ''' Passes the array on to the overload that fills the text through CreateMessage and also sets
    ''' an icon.
    ''' </summary>
    Function Show(ByVal pintNumber As Integer, _
                  ByVal pblnIncludeCaption As Boolean, _
                  ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, _
                  ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, _
                  ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pintNumber, pblnIncludeCaption, ptypButtons, ptypIcon, pstrParamArray)
    End Function


    ''' <summary>
    ''' Text comes from GetText here; ptypDefaultButton picks which button has focus when the box
    ''' opens.
    ''' </summary>
    Function Show(ByVal pintNumber As Integer, _
                  ByVal pblnIncludeCaption As Boolean, _
                  ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, _
                  ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, _
                  ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pintNumber, pblnIncludeCaption, ptypButtons, ptypIcon, ptypDefaultButton)
    End Function


    ''' <summary>
    ''' The target overload declares its array as ParamArray, but an array passed in that position
    ''' is used as it is rather than wrapped in another array.
    ''' </summary>
    Function Show(ByVal pintNumber As Integer, _
                  ByVal pblnIncludeCaption As Boolean, _
                  ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, _
                  ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, _
                  ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, _
                  ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pintNumber, pblnIncludeCaption, ptypButtons, ptypIcon, ptypDefaultButton, pstrParamArray)
    End Function


    ''' <summary>
    ''' ptypOptions is handed straight to MessageBox as MessageBoxOptions flags, for example
    ''' right-to-left reading.
    ''' </summary>
    Function Show(ByVal pintNumber As Integer, _
                  ByVal pblnIncludeCaption As Boolean, _
                  ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, _
                  ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, _
                  ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, _
                  ByVal ptypOptions As System.Windows.Forms.MessageBoxOptions, _
                  ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pintNumber, pblnIncludeCaption, ptypButtons, ptypIcon, ptypDefaultButton, ptypOptions, pstrParamArray)

    End Function


    ''' <summary>
    ''' Shortest numbered form: the target calls MessageBox with text alone, so no caption argument
    ''' is passed and resource 7119 plays no part.
    ''' </summary>
    Function Show(ByVal pintNumber As Integer, ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show
        Return MessageDialog.Show(pintNumber, pstrParamArray)
    End Function


    ''' <summary>
    ''' Shows pobjException.Message word for word, bypassing the resource tables.
    ''' </summary>
    Function Show(ByVal pobjException As SPFException, _
                  ByVal pblnIncludeCaption As Boolean, _
                  ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, _
                  ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pobjException, pblnIncludeCaption, ptypButtons, ptypIcon)
    End Function


    ''' <summary>
    ''' The caller supplies finished text, which is displayed exactly as passed; only the caption
    ''' still depends on resources.
    ''' </summary>
    Function Show(ByVal pstrInternationalisedText As String, _
                  ByVal pblnIncludeCaption As Boolean, _
                  ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, _
                  ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, _
                  ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show

        Return MessageDialog.Show(pstrInternationalisedText, pblnIncludeCaption, ptypButtons, ptypIcon, ptypDefaultButton)
    End Function


    ''' <summary>
    ''' Overloads from here on pass pobjOwner first, so the box is shown owned by that window rather
    ''' than unowned.
    ''' </summary>
    Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show
        Return MessageDialog.Show(pobjOwner, pintNumber, pblnIncludeCaption, pstrParamArray)
    End Function


    ''' <summary>
    ''' Owner form with a button set; the text is still built from the number and the array.
    ''' </summary>
    Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show
        Return MessageDialog.Show(pobjOwner, pintNumber, pblnIncludeCaption, ptypButtons, pstrParamArray)
    End Function


    ''' <summary>
    ''' Owner form adding an icon to the button set.
    ''' </summary>
    Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show
        Return MessageDialog.Show(pobjOwner, pintNumber, pblnIncludeCaption, ptypButtons, ptypIcon, pstrParamArray)
    End Function


    Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show
        Return MessageDialog.Show(pobjOwner, pintNumber, pblnIncludeCaption, ptypButtons, ptypIcon, ptypDefaultButton, pstrParamArray)
    End Function

    ''' <summary>
    ''' Fullest owner form, carrying every MessageBox setting this wrapper supports.
    ''' </summary>
    Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal ptypOptions As System.Windows.Forms.MessageBoxOptions, ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show
        Return MessageDialog.Show(pobjOwner, pintNumber, pblnIncludeCaption, ptypButtons, ptypIcon, ptypDefaultButton, ptypOptions, pstrParamArray)
    End Function

    ''' <summary>
    ''' Owner form with no caption flag; the target passes only the owner and the text to
    ''' MessageBox.
    ''' </summary>
    Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pstrParamArray() As String) As System.Windows.Forms.DialogResult Implements IMessageDialogProvider.Show
        Return MessageDialog.Show(pobjOwner, pintNumber, pstrParamArray)
    End Function
#End Region

End Class

''' <summary>
''' Class to assist in the display of SPFMessages.
''' </summary>
Public Class MessageDialog

    ' overrides for all overload methods... set 'include caption' to true to use applications caption
    Public Shared Function Show(ByVal pstrInternationalisedText As String, _
                                ByVal pblnIncludeCaption As Boolean, _
                                ByVal ptypButtons As MessageBoxButtons, _
                                ByVal ptypIcon As MessageBoxIcon, _
                                ByVal ptypDefaultButton As MessageBoxDefaultButton) As DialogResult

        ' The only overload that takes ready text: nothing is looked up but the title.
        Return Windows.Forms.MessageBox.Show(pstrInternationalisedText, _
                                    GetCaption(pblnIncludeCaption), _
                                    ptypButtons, _
                                    ptypIcon, _
                                    ptypDefaultButton)
    End Function

    ''' <summary>
    ''' Widest ownerless overload. Because pstrParamArray is ParamArray, callers can list values
    ''' inline, e.g. Show(12, True, buttons, icon, defButton, opts, "a", "b") gives CreateMessage
    ''' the array {"a", "b"}; with none listed it receives an empty array, not Nothing.
    ''' </summary>
    Public Shared Function Show(ByVal pintNumber As Integer, _
                          ByVal pblnIncludeCaption As Boolean, _
                          ByVal ptypButtons As MessageBoxButtons, _
                          ByVal ptypIcon As MessageBoxIcon, _
                          ByVal ptypDefaultButton As MessageBoxDefaultButton, _
                          ByVal ptypOptions As MessageBoxOptions, _
                          ByVal ParamArray pstrParamArray() As String) As DialogResult

        ' The text is built before MessageBox is called, so if the resource lookup throws, the
        ' exception leaves Show and no box appears.
        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(strMessage, _
                                    GetCaption(pblnIncludeCaption), _
                                    ptypButtons, _
                                    ptypIcon, _
                                    ptypDefaultButton, _
                                    ptypOptions)
    End Function

    ''' <summary>
    ''' ParamArray overload without options; the provider's six-argument Show also resolves here.
    ''' </summary>
    Public Shared Function Show(ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal ptypIcon As MessageBoxIcon, _
                              ByVal ptypDefaultButton As MessageBoxDefaultButton, _
                              ByVal ParamArray pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(strMessage, _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons, _
                                 ptypIcon, _
                                 ptypDefaultButton)

    End Function


    ''' <summary>
    ''' No parameters are given, so GetText supplies the text unfilled.
    ''' </summary>
    Public Shared Function Show(ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal ptypIcon As MessageBoxIcon, _
                              ByVal ptypDefaultButton As MessageBoxDefaultButton) As DialogResult

        Return Windows.Forms.MessageBox.Show(GetText(pintNumber), _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons, _
                                 ptypIcon, _
                                 ptypDefaultButton)
    End Function

    ''' <summary>
    ''' The array here is plain, not ParamArray, so even one value must be wrapped in an array.
    ''' </summary>
    Public Shared Function Show(ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal ptypIcon As MessageBoxIcon, _
                              ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(strMessage, _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons, _
                                 ptypIcon)

    End Function

    ''' <summary>
    ''' Text from the number alone, plus buttons and icon; target of the provider's four-argument
    ''' form.
    ''' </summary>
    Public Shared Function Show(ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal ptypIcon As MessageBoxIcon) As DialogResult

        Return Windows.Forms.MessageBox.Show(GetText(pintNumber), _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons, _
                                 ptypIcon)
    End Function


    ''' <summary>
    ''' MessageBox picks its default icon and default button here, as neither is passed.
    ''' </summary>
    Public Shared Function Show(ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(strMessage, _
                                 GetCaption(pblnIncludeCaption), ptypButtons)


    End Function

    ''' <summary>
    ''' OK button only, because MessageBox.Show(text, caption) takes no button choice.
    ''' </summary>
    Public Shared Function Show(ByVal pintNumber As Integer, _
                             ByVal pblnIncludeCaption As Boolean, _
                             ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(strMessage, _
                                 GetCaption(pblnIncludeCaption))

    End Function

    ''' <summary>
    ''' No caption flag: MessageBox is called with the text alone.
    ''' </summary>
    Public Shared Function Show(ByVal pintNumber As Integer, ByVal pstrParamArray() As String) As DialogResult
        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(strMessage)
    End Function

    ''' <summary>
    ''' Owner counterpart of the widest overload; pobjOwner goes in as MessageBox's first argument.
    ''' </summary>
    Public Shared Function Show(ByVal pobjOwner As IWin32Window, _
                              ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal ptypIcon As MessageBoxIcon, _
                              ByVal ptypDefaultButton As MessageBoxDefaultButton, _
                              ByVal ptypOptions As MessageBoxOptions, _
                              ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(pobjOwner, _
                                 strMessage, _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons, _
                                 ptypIcon, _
                                 ptypDefaultButton, _
                                 ptypOptions)
    End Function

    ''' <summary>
    ''' Mirrors the ownerless default-button overload, with the owner added.
    ''' </summary>
    Public Shared Function Show(ByVal pobjOwner As IWin32Window, _
                              ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal ptypIcon As MessageBoxIcon, _
                              ByVal ptypDefaultButton As MessageBoxDefaultButton, _
                              ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(pobjOwner, _
                                 strMessage, _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons, _
                                 ptypIcon, _
                                 ptypDefaultButton)
    End Function

    ''' <summary>
    ''' Owner form with buttons and icon; MessageBox chooses the default button.
    ''' </summary>
    Public Shared Function Show(ByVal pobjOwner As IWin32Window, _
                              ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal ptypIcon As MessageBoxIcon, _
                              ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(pobjOwner, _
                                 strMessage, _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons, _
                                 ptypIcon)
    End Function

    ''' <summary>
    ''' Owner form with buttons only.
    ''' </summary>
    Public Shared Function Show(ByVal pobjOwner As IWin32Window, _
                              ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(pobjOwner, _
                                 strMessage, _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons)
    End Function

    ''' <summary>
    ''' Owner form with caption and an OK button only.
    ''' </summary>
    Public Shared Function Show(ByVal pobjOwner As IWin32Window, _
                              ByVal pintNumber As Integer, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(pobjOwner, _
                                 strMessage, _
                                 GetCaption(pblnIncludeCaption))
    End Function

    ''' <summary>
    ''' Owner form with no caption argument, mirroring the text-only overload.
    ''' </summary>
    Public Shared Function Show(ByVal pobjOwner As IWin32Window, _
                              ByVal pintNumber As Integer, _
                              ByVal pstrParamArray() As String) As DialogResult

        Dim strMessage As String = CreateMessage(pstrParamArray, pintNumber)
        Return Windows.Forms.MessageBox.Show(pobjOwner, strMessage)
    End Function


    ''' <summary>
    ''' pobjException must not be Nothing, since reading Message from Nothing throws
    ''' NullReferenceException before any box shows.
    ''' </summary>
    Public Shared Function Show(ByVal pobjException As SPFException, _
                              ByVal pblnIncludeCaption As Boolean, _
                              ByVal ptypButtons As MessageBoxButtons, _
                              ByVal ptypIcon As MessageBoxIcon) As DialogResult

        Return Windows.Forms.MessageBox.Show(pobjException.Message, _
                                 GetCaption(pblnIncludeCaption), _
                                 ptypButtons, _
                                 ptypIcon)
    End Function

    ''' <summary>
    ''' Returns a new provider on every call; the provider holds no fields, so any instance behaves
    ''' the same.
    ''' </summary>
    Public Shared Function GetMessageDialogProvider() As IMessageDialogProvider
        Return New MessageDialogProvider
    End Function

#Region "Private Methods"

    ''' <summary>
    ''' Lookup by number with no parameters, used only by the overloads that lack a parameter array.
    ''' </summary>
    Private Shared Function GetText(ByVal pintNumber As Integer) As String
        Return Global.SPF.Client.Resources.SPFResources.GetString(pintNumber)
    End Function
    ''' <summary>
    ''' False gives an empty string, which MessageBox shows as a blank title; True reads resource
    ''' string 7119 afresh on each call.
    ''' </summary>
    Private Shared Function GetCaption(ByVal pblnIncludeCaption As Boolean) As String
        If pblnIncludeCaption = True Then
            Return Global.SPF.Client.Resources.SPFResources.GetString(7119)
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Every overload that receives a parameter array goes through here: the number picks the
    ''' resource string and GetStringWithParameters combines it with the array, which is passed on
    ''' unchanged even when it is empty or Nothing.
    ''' </summary>
    Private Shared Function CreateMessage(ByVal pstrParamArray() As String, ByVal pintNumber As Integer) As String
        Dim strMessage As String

        strMessage = Global.SPF.Client.Resources.SPFResources.GetStringWithParameters(pintNumber, pstrParamArray)

        Return strMessage
    End Function

#End Region

End Class

End Namespace
