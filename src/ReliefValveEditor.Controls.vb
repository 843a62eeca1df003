Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter
Imports System.Windows.Interop
Imports System.Windows

Partial Public Class ReliefValveEditor
    Inherits FormEditorBase
    Implements INotifyPropertyChanged

#Region "Designer generated code"

#Region "Controls"

#End Region

#End Region

End Class
