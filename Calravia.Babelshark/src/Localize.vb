Imports CalraVia.Core.Resources

''' <summary>
''' The texts of the pane in its language: GetString reads the key from BttreeResourceManager, and
''' TelerikCustomLocalizationManager gives the grid's own texts as "ControlName.key".
''' </summary>
Public Class Localize
    Public Property Language As String
    Public Property BttreeResourceManager As TxtResourceManager
    ''' <summary>The control whose texts TelerikCustomLocalizationManager gives.</summary>
    Public Property ControlName As String
    Public ReadOnly Property TelerikCustomLocalizationManager As Telerik.Windows.Controls.LocalizationManager

    Public Sub New()
        TelerikCustomLocalizationManager = New TelerikLocalizationManager(Me)
    End Sub

    ''' <summary>The text of the key, or Nothing if the resources lack it.</summary>
    Public Function GetString(ByVal Key As String) As String
        Return BttreeResourceManager.GetString(Key)
    End Function

    Private Class TelerikLocalizationManager
        Inherits Telerik.Windows.Controls.LocalizationManager

        Private ReadOnly lcLocalize As Localize

        Public Sub New(ByVal Localize As Localize)
            lcLocalize = Localize
        End Sub

        ''' <summary>The pane's text for the key, or Nothing to keep the control's own.</summary>
        Public Overrides Function GetStringOverride(ByVal Key As String) As String
            If lcLocalize.BttreeResourceManager Is Nothing Then Return Nothing
            Return lcLocalize.BttreeResourceManager.GetString(lcLocalize.ControlName & "." & Key)
        End Function
    End Class
End Class
