' Stand-in for DevComponents.Editors.ComboBoxEx, which no registry serves: a ComboBox and nothing more.
Imports System.Windows.Forms

Namespace DevComponents.Editors

    Public Class ComboBoxEx
        Inherits ComboBox
    End Class

End Namespace
