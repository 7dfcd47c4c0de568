''' <summary>
''' Licensing modes numbered 0 to 2, as carried in CLib4TeamInitParams.eLicMode.
''' </summary>
Public Enum eLicMode
    licmAuto
    licmComp
    licmUser
End Enum
