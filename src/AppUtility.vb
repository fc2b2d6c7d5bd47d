Imports FMessegeBox

Public Module AppUtility

    Public Enum enmFormState
        Normal
    End Enum

    Public Function FMessage(text As String, caption As String, icon As FMessegeBoxIcons, buttons As FMessegeBoxButtons) As DialogResult
        ' Passes buttons before icon, the order Show takes, though callers of this wrapper give
        ' icon first.
        Return FarsiMessegeBox.Show(text, caption, buttons, icon)
    End Function
End Module
