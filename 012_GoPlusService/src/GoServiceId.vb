''' <summary>
''' Service ids of the mail services called by name (the key of sp_MailService_Key and of the plan
''' read by sp_MailServicePlan_CheckExec). The PrisaVia reports keep the ids their Subs use.
''' </summary>
Public Enum GoServiceId As Short
    ErroriProgramma = 20
    ReWiDeMailControlloEsistenzePlusReWiDe = 22
    PrisaViaReportFatturatoAnnualeClientiVolumeValore = 24
    PrisaViaReportAnalisiFatturatoAnnualeClienti = 25
    PrisaViaReportFatturatoAnnualeAgentiVolumeValore = 26
    PrisaViaReportAnalisiFatturatoIreneVolumeValore = 27
    PrisaViaReportFatturatoMensileClienti = 28
End Enum
