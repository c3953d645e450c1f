Option Strict On
Option Explicit On

Partial Public Class Application
    Inherits System.Windows.Application

    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()> _
        Get
            Dim ___Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = Nothing
            If (___Info Is Nothing) Then
                ___Info = New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
            End If
            Return ___Info
        End Get
    End Property
End Class
