' Declares an abstraction for message boxes: callers pass finished text, a message number with
' parameter strings, or an SPFException, and each overload returns the DialogResult for the button
' the user chose. Overloads differ by whether they take an owner window and by how many MessageBox
' settings they take: buttons, icon, default button, and options. Shorter overloads drop settings
' from the end of this sequence. The settings a caller leaves out are filled in by the
' implementation, since the interface sets no defaults.
Option Infer On
Option Strict On
Option Explicit On


Namespace Forms
    ''' <summary>
    ''' The owner-based overloads have matching owner-less overloads with the same order of
    ''' settings, so a caller can switch between them by adding or removing the first argument.
    ''' </summary>
    Public Interface IMessageDialogProvider

        ''' <summary>
        ''' This is the only overload that takes text instead of a message number, so it has no
        ''' parameter array, and the caller must supply text that is already internationalised.
        ''' </summary>
        Function Show(ByVal pstrInternationalisedText As String, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult


        ''' <summary>
        ''' This is the fullest number-based form, and it is the only owner-based overload that also
        ''' takes MessageBoxOptions, along with the owner window, caption flag and every MessageBox
        ''' setting.
        ''' </summary>
        Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal ptypOptions As System.Windows.Forms.MessageBoxOptions, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        ''' <summary>
        ''' Each owner overload from here down leaves out one more trailing setting, so what it
        ''' omits is left to the implementation.
        ''' </summary>
        Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        ''' <summary>
        ''' This is the shortest owner overload, with only the owner, the number and its parameter
        ''' strings, so the caption, buttons and icon are left to the implementation.
        ''' </summary>
        Function Show(ByVal pobjOwner As System.Windows.Forms.IWin32Window, ByVal pintNumber As Integer, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        ''' <summary>
        ''' The owner-less overloads let the implementation choose the parent window, so modality is
        ''' not tied to a particular form.
        ''' </summary>
        Function Show(ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal ptypOptions As System.Windows.Forms.MessageBoxOptions, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        Function Show(ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        ''' <summary>
        ''' This overload and the one at the four-setting level take no parameter array, so they
        ''' suit messages whose numbers need no parameter strings.
        ''' </summary>
        Function Show(ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal ptypDefaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult


        Function Show(ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        Function Show(ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon) As System.Windows.Forms.DialogResult


        Function Show(ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        Function Show(ByVal pintNumber As Integer, ByVal pblnIncludeCaption As Boolean, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        ''' <summary>
        ''' This is the minimal form, with only a number and its parameters.
        ''' </summary>
        Function Show(ByVal pintNumber As Integer, ByVal pstrParamArray As String()) As System.Windows.Forms.DialogResult


        ''' <summary>
        ''' The exception takes the place of the message number and parameter strings, so this
        ''' overload cannot add parameter strings or an owner window.
        ''' </summary>
        Function Show(ByVal pobjException As SPFException, ByVal pblnIncludeCaption As Boolean, ByVal ptypButtons As System.Windows.Forms.MessageBoxButtons, ByVal ptypIcon As System.Windows.Forms.MessageBoxIcon) As System.Windows.Forms.DialogResult

    End Interface

End Namespace
