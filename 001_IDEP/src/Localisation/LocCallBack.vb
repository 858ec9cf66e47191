' Callback signature taking a Windows Forms control and a mnemonic string.
Namespace Localisation

    Public Delegate Sub LocalisationCallback(ByVal control As System.Windows.Forms.Control, ByVal mnemonic As String)

End Namespace
