''' <summary>
''' Licensing states; telemetry reports Licensed as licensed and every other state as trial.
''' </summary>
Public Enum LicenseState
    Licensed
    Trial
End Enum
