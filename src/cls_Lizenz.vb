Option Strict Off

''' <summary>
''' A plain container for license data in which each Overridable property reads and writes one
''' Protected backing field.
''' </summary>
Public Class cls_Lizenz

    Protected sL_ART As Integer
    ''' <summary>
    ''' Because the backing fields are Protected, derived classes can overrid an accessor and still
    ''' reach the stored value directly.
    ''' </summary>
    Public Overridable Property L_ART() As Integer
        Get
            Return sL_ART
        End Get
        Set(ByVal value As Integer)
            sL_ART = value
        End Set
    End Property

    Protected sPRODUKT As Integer
    Public Overridable Property PRODUKT() As Integer
        Get
            Return sPRODUKT
        End Get
        Set(ByVal value As Integer)
            sPRODUKT = value
        End Set
    End Property

    Protected sKD_NAME As String
    Public Overridable Property KD_NAME() As Integer
        Get
            Return sKD_NAME
        End Get
        Set(ByVal value As Integer)
            sKD_NAME = value
        End Set
    End Property

    Protected sL_IN_Tage As Integer
    Public Overridable Property L_IN_Tage() As Integer
        Get
            Return sL_IN_Tage
        End Get
        Set(ByVal value As Integer)
            sL_IN_Tage = value
        End Set
    End Property

    Protected sA_DATUM As Date
    Public Overridable Property A_DATUM() As Date
        Get
            Return sA_DATUM
        End Get
        Set(ByVal value As Date)
            sA_DATUM = value
        End Set
    End Property

    Protected sL_UMFANG As Integer
    Public Overridable Property L_UMFANG() As Integer
        Get
            Return sL_UMFANG
        End Get
        Set(ByVal value As Integer)
            sL_UMFANG = value
        End Set
    End Property

    Protected sKD_WERK As String
    Public Overridable Property KD_WERK() As Integer
        Get
            Return sKD_WERK
        End Get
        Set(ByVal value As Integer)
            sKD_WERK = value
        End Set
    End Property

    Protected sVersion As Integer
    Public Overridable Property Version() As Integer
        Get
            Return sVersion
        End Get
        Set(ByVal value As Integer)
            sVersion = value
        End Set
    End Property

End Class
