' Type code serializers and designers are constructed with different classes
' at design time than they are at runtime. Since object construction is done
' reflectively at runtime, all references to the construct-able types must be
' persisted (in a constant); if that type instance is renamed or moved, the
' constant must be updated to reflect that change.
Module DesignTimeConstants
    ''' <summary>
    ''' These are assembly-qualified names, so the version, culture and public key token must match
    ''' the installed designer assembly or loading the type fails.
    ''' </summary>
    Public Const RibbonTypeSerializer As String = "Microsoft.VisualStudio.Tools.Office.Ribbon.Serialization.RibbonTypeCodeDomSerializer, Microsoft.VisualStudio.Tools.Office.Designer, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"
    Public Const RibbonBaseTypeSerializer As String = "System.ComponentModel.Design.Serialization.TypeCodeDomSerializer, System.Design"
    Public Const RibbonDesigner As String = "Microsoft.VisualStudio.Tools.Office.Ribbon.Design.RibbonDesigner, Microsoft.VisualStudio.Tools.Office.Designer, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"
End Module
