' Keeps the add-in's Factory and ThisAddIn instances in shared properties, which the generated
' constructor and Initialize fill so other code can reach them through Globals.
Partial Public Class Globals

    Private Shared WithEvents _Factory As Microsoft.Office.Tools.Factory

    Private Shared _ThisAddIn As PPT_Monitor_add_in.ThisAddIn

    Friend Shared Property Factory() As Microsoft.Office.Tools.Factory
        Get
            Return _Factory
        End Get
        Set(ByVal value As Microsoft.Office.Tools.Factory)
            ' Each value can be set only once: a second set throws NotSupportedException, while
            ' setting Nothing leaves the slot open.
            If (_Factory Is Nothing) Then
                _Factory = value
            Else
                Throw New System.NotSupportedException
            End If
        End Set
    End Property

    Friend Shared Property ThisAddIn() As PPT_Monitor_add_in.ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As PPT_Monitor_add_in.ThisAddIn)
            If (_ThisAddIn Is Nothing) Then
                _ThisAddIn = value
            Else
                Throw New System.NotSupportedException
            End If
        End Set
    End Property

End Class
