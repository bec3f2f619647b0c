Imports Microsoft.Office.Tools.Word

' Expose instances created in ThisAddin for use in Ribbon code
<System.Diagnostics.DebuggerNonUserCode()> _
<System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")> _
Friend NotInheritable Class Globals
    Private Shared _ThisAddIn As ThisAddIn
    Private Shared _factory As ApplicationFactory
    Private Shared _ThisRibbonCollection As ThisRibbonCollection

    ''' <summary>
    ''' All members are shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ' The add-in instance is assigned to this class's shared member once.
    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As ThisAddIn)
            ' This can be set only once. A second assignment throws NotSupportedException, even if
            ' it passes the same instance again.
            If _ThisAddIn Is Nothing Then
                _ThisAddIn = value
                Return
            End If
            Throw New System.NotSupportedException()
        End Set
    End Property

    ' Factory wrapping Word's model interfaces in Microsoft.Office.Tools.Word.
    ' This is to be used instead of directly using the model interfaces (Right-click the Factory member 
    ' and click Go To Definition). In addition to core model objects, the factory is also used to generate 
    ' managed counterparts for add-in content embedded in an Office document (for example, Charts, ListObjects, 
    ' or NamedRanges with data bindings).
    Friend Shared Property Factory() As ApplicationFactory
        Get
            Return _factory
        End Get
        Set(ByVal value As ApplicationFactory)
            ' The same set-once rule as ThisAddIn applies here. Ribbons reads this value on first
            ' use.
            If _factory Is Nothing Then
                _factory = value
                Return
            End If
            Throw New System.NotSupportedException()
        End Set
    End Property

    ' Expose an Office ribbon created in ThisAddIn for use in this project.
    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            ' Created on first read, so Factory must already be assigned or this throws a
            ' NullReferenceException.
            If _ThisRibbonCollection Is Nothing Then
                _ThisRibbonCollection = New ThisRibbonCollection(_factory.GetRibbonFactory())
            End If
            Return _ThisRibbonCollection
        End Get
    End Property
End Class
