Option Compare Text

''' <summary>
''' An action started from the add-in (a menu button, or Nothing for the Code Builder panes, whose
''' LicManager menu context is set beforehand). IsLicensed is the licence check that
''' CommandBarButton.Execute makes before any action runs.
''' </summary>
Friend Class MenuAction

    Friend ReadOnly Property Button As CommandBarButton

    Friend Sub New(ByVal button As CommandBarButton)
        _Button = button
    End Sub

    ''' <summary>
    ''' False when the add-in is not licensed; unless silent, the user is told and offered to buy.
    ''' </summary>
    Friend Function IsLicensed(ByVal silent As Boolean) As Boolean
        Return Licensing3.LicenseManager.IsLicensed(silent)
    End Function

End Class
