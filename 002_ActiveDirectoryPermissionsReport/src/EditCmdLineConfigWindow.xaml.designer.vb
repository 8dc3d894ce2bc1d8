Partial Public Class EditCmdLineConfigWindow
    Inherits System.Windows.Window

    Friend WithEvents TitleLbl As System.Windows.Controls.TextBlock
    Friend WithEvents HelpLnk As System.Windows.Documents.Hyperlink
    Friend WithEvents DomainBox As System.Windows.Controls.TextBox
    Friend WithEvents UsernameLbl As System.Windows.Controls.TextBlock
    Friend WithEvents SetCredentialsBtn As System.Windows.Controls.Button
    Friend WithEvents DomainRadio As System.Windows.Controls.RadioButton
    Friend WithEvents GpoRadio As System.Windows.Controls.RadioButton
    Friend WithEvents CustomRadio As System.Windows.Controls.RadioButton
    Friend WithEvents CustomPanel As System.Windows.Controls.DockPanel
    Friend WithEvents CustomLdapServerBox As System.Windows.Controls.TextBox
    Friend WithEvents CustomPathBox As System.Windows.Controls.TextBox
    Friend WithEvents DomainObjectsPanel As System.Windows.Controls.DockPanel
    Friend WithEvents EntireDomainRadio As System.Windows.Controls.RadioButton
    Friend WithEvents DomainImage As System.Windows.Controls.Image
    Friend WithEvents SpecificObjectRadio As System.Windows.Controls.RadioButton
    Friend WithEvents BrowseOUBtn As System.Windows.Controls.Button
    Friend WithEvents OuImage As System.Windows.Controls.Image
    Friend WithEvents SpecificObjectPathBox As System.Windows.Controls.TextBox
    Friend WithEvents ChildObjectsPanel As System.Windows.Controls.WrapPanel
    Friend WithEvents AllChildrenRadio As System.Windows.Controls.RadioButton
    Friend WithEvents NoChildrenRadio As System.Windows.Controls.RadioButton
    Friend WithEvents ChildLevelRadio As System.Windows.Controls.RadioButton
    Friend WithEvents MaxChildLimitBox As System.Windows.Controls.TextBox
    Friend WithEvents FilterLbl As System.Windows.Controls.TextBlock
    Friend WithEvents ViewFilterBtn As System.Windows.Controls.Button
    Friend WithEvents BrowseFilterBtn As System.Windows.Controls.Button
    Friend WithEvents GetDirectMembersChk As System.Windows.Controls.CheckBox
    Friend WithEvents GetNestedMembersChk As System.Windows.Controls.CheckBox
    Friend WithEvents GetPrimaryMembersChk As System.Windows.Controls.CheckBox
    Friend WithEvents GetOwnersChk As System.Windows.Controls.CheckBox
    Friend WithEvents GetDisplayNamesChk As System.Windows.Controls.CheckBox
    Friend WithEvents CsvRadio As System.Windows.Controls.RadioButton
    Friend WithEvents HtmlRadio As System.Windows.Controls.RadioButton
    Friend WithEvents ExcelRadio As System.Windows.Controls.RadioButton
    Friend WithEvents AdprRadio As System.Windows.Controls.RadioButton
    Friend WithEvents SetExportSettingsBtn As System.Windows.Controls.Button
    Friend WithEvents ExportFileChk As System.Windows.Controls.CheckBox
    Friend WithEvents BrowseExportFileBtn As System.Windows.Controls.Button
    Friend WithEvents ExportFilePathBox As System.Windows.Controls.TextBox
    Friend WithEvents EmailChk As System.Windows.Controls.CheckBox
    Friend WithEvents EmailRecipientBox As System.Windows.Controls.TextBox
    Friend WithEvents EditSmtpBtn As System.Windows.Controls.Button
    Friend WithEvents OKBtn As System.Windows.Controls.Button
    Friend WithEvents CancelBtn As System.Windows.Controls.Button

End Class
