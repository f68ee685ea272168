''' <summary>
''' Choices for the mixed-payment queries of DAL.actPayVisaMix. The values are only compared in
''' code and never stored.
''' </summary>
Public Class EnumFun

    ''' <summary>
    ''' Which payment lines GetAllPayDataSql reads: real payments (actPay/actPayVisa), offsets
    ''' (actPay1/actPayVisa1) or both.
    ''' </summary>
    Public Enum ActMixPayType
        RealPayOnly
        OffSetPayOnly
        ActVisaAndTempPay
    End Enum

    ''' <summary>
    ''' Which lines GetReadyForPaySQL lists: voucher lines with money left, offset payment lines or
    ''' both.
    ''' </summary>
    Public Enum ReadyForPaySqlType
        actVisaMoneyLeftOnly
        OffSetPayOnly
        ActVisaAndTempPay
    End Enum

End Class
