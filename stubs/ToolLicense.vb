' STAND-IN for the tool's licence component, which is not part of this source and can't be had
' here. It always refuses: UnlockDLL leaves the tool locked and IsDLLUnlocked stays False.
Friend Class ToolLicense
    Private m_Unlocked As Boolean = False

    Friend Sub UnlockDLL()
    End Sub

    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return m_Unlocked
        End Get
    End Property
End Class
