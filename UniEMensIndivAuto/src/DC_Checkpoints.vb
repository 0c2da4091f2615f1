''' <summary>
''' The points of a file's processing where DCBL checks the integrity of the downloaded controls.
''' Start asks the service; the others compare with what Start cached.
''' </summary>
Public Enum DC_Checkpoints
    Start
    CaratteristicheContributive
    ControlliEstesi
    Zippatura
End Enum
