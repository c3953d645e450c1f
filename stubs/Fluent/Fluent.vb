' Stand-in for the Fluent.Ribbon library, which the package registry here does not serve.
' It holds only what MainWindow uses and hands the work on to the ribbon that WPF ships,
' System.Windows.Controls.Ribbon.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("urn:fluent-ribbon", "Fluent")>

Public Class RibbonWindow
    Inherits Controls.Ribbon.RibbonWindow
End Class

Public Class Ribbon
    Inherits Controls.Ribbon.Ribbon

    Public Event SelectedTabChanged As SelectionChangedEventHandler

    ''' <summary>
    ''' The File menu.
    ''' </summary>
    Public Property Menu As RibbonApplicationMenu
        Get
            Return ApplicationMenu
        End Get
        Set(value As RibbonApplicationMenu)
            ApplicationMenu = value
        End Set
    End Property

    Public ReadOnly Property SelectedTabItem As RibbonTabItem
        Get
            Return TryCast(SelectedItem, RibbonTabItem)
        End Get
    End Property

    ''' <summary>
    ''' The first tab is selected at start.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        If SelectedIndex < 0 AndAlso Items.Count > 0 Then SelectedIndex = 0
    End Sub

    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        MyBase.OnSelectionChanged(e)
        RaiseEvent SelectedTabChanged(Me, e)
    End Sub
End Class

Public Class RibbonTabItem
    Inherits RibbonTab
End Class

Public Class RibbonGroupBox
    Inherits RibbonGroup
End Class

Public Class Backstage
    Inherits RibbonApplicationMenu
End Class

Public Class BackstageTabControl
    Inherits StackPanel
End Class

Public Class Button
    Inherits RibbonButton

    ''' <summary>
    ''' Kept in the ribbon button's Label.
    ''' </summary>
    Public Property Header As String
        Get
            Return Label
        End Get
        Set(value As String)
            Label = value
        End Set
    End Property

    ''' <summary>
    ''' "Large" gives a large control size.
    ''' </summary>
    Public Property SizeDefinition As String
        Get
            Return If(ControlSizeDefinition?.ImageSize = RibbonImageSize.Large, "Large", "")
        End Get
        Set(value As String)
            If value = "Large" Then
                ControlSizeDefinition = New RibbonControlSizeDefinition With {.ImageSize = RibbonImageSize.Large, .IsLabelVisible = True}
            End If
        End Set
    End Property
End Class
