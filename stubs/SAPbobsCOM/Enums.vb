' Stand-in for the ERP's DI API (SAPbobsCOM): the enums this project uses.

Public Enum BoDataServerTypes
    dst_MSSQL
    dst_HANADB
End Enum

Public Enum BoSuppLangs
    ln_English
End Enum

Public Enum BoObjectTypes
    BoRecordset
End Enum

Public Enum GeneralServiceDataInterfaces
    gsGeneralData
    gsGeneralDataParams
End Enum
