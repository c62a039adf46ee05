' Stand-in for Windows CE's soft keyboard (Microsoft.WindowsCE.Forms.InputPanel): there is none here,
' so it only keeps the Enabled flag that the forms set and restore.
Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel
        Public Property Enabled As Boolean
    End Class

End Namespace
