' Carries one customer record for XML sync as nineteen string properties, each backed by a private
' field with a plain getter and setter. XmlSerializer reads and writes the public properties, so
' each element name is the property name, prefixes included, and renaming a property changes the
' XML contract. No value is converted, trimmed or validated here, so whatever text is set is
' written back unchanged.
Namespace Infrastructure.Syncdata
''' <summary>
''' AnonymousType keeps the type unnamed in a generated schema; the root element takes the class
''' name, CustomerSyncdata, in no namespace, and a null root is not marked with xsi:nil.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)>
Public Class CustomerSyncdata
    ''' <summary>
    ''' Private fields are skipped by XmlSerializer; only the matching public properties are
    ''' serialized.
    ''' </summary>
    Private _str_no As String
    Private _int_company As String
    Private _str_corporateno As String
    Private _str_assigner As String
    Private _str_invoice_name As String
    Private _str_invoice_address1 As String
    Private _str_invoice_address2 As String
    Private _str_invoice_postcode As String
    Private _str_invoice_city As String
    Private _str_invoice_phone As String
    Private _str_invoice_mobile As String
    Private _str_invoice_fax As String
    Private _str_invoice_email As String
    Private _str_comment As String
    Private _str_pricelist As String
    Private _int_private_customer As String
    Private _int_buildservice As String
    Private _str_companycodetext As String
    Private _str_einvoice_id As String

    ''' <summary>
    ''' Like every setter here, this stores the value as given, and setting Nothing is allowed.
    ''' </summary>
    Public Property str_no() As String
        Get
            Return Me._str_no
        End Get
        Set(value As String)
            Me._str_no = value
        End Set
    End Property

    ''' <summary>
    ''' Typed String despite the int_ prefix, so the value travels as text and is never parsed; "12"
    ''' and "abc" both round-trip as given.
    ''' </summary>
    Public Property int_company() As String
        Get
            Return Me._int_company
        End Get
        Set(value As String)
            Me._int_company = value
        End Set
    End Property

    Public Property str_corporateno() As String
        Get
            Return Me._str_corporateno
        End Get
        Set(value As String)
            Me._str_corporateno = value
        End Set
    End Property

    Public Property str_assigner() As String
        Get
            Return Me._str_assigner
        End Get
        Set(value As String)
            Me._str_assigner = value
        End Set
    End Property

    ''' <summary>
    ''' The invoice properties are independent strings; nothing here checks postcode, phone or email
    ''' format or keeps them consistent with each other.
    ''' </summary>
    Public Property str_invoice_name() As String
        Get
            Return Me._str_invoice_name
        End Get
        Set(value As String)
            Me._str_invoice_name = value
        End Set
    End Property

    Public Property str_invoice_address1() As String
        Get
            Return Me._str_invoice_address1
        End Get
        Set(value As String)
            Me._str_invoice_address1 = value
        End Set
    End Property

    Public Property str_invoice_address2() As String
        Get
            Return Me._str_invoice_address2
        End Get
        Set(value As String)
            Me._str_invoice_address2 = value
        End Set
    End Property

    Public Property str_invoice_postcode() As String
        Get
            Return Me._str_invoice_postcode
        End Get
        Set(value As String)
            Me._str_invoice_postcode = value
        End Set
    End Property

    Public Property str_invoice_city() As String
        Get
            Return Me._str_invoice_city
        End Get
        Set(value As String)
            Me._str_invoice_city = value
        End Set
    End Property

    Public Property str_invoice_phone() As String
        Get
            Return Me._str_invoice_phone
        End Get
        Set(value As String)
            Me._str_invoice_phone = value
        End Set
    End Property

    Public Property str_invoice_mobile() As String
        Get
            Return Me._str_invoice_mobile
        End Get
        Set(value As String)
            Me._str_invoice_mobile = value
        End Set
    End Property

    Public Property str_invoice_fax() As String
        Get
            Return Me._str_invoice_fax
        End Get
        Set(value As String)
            Me._str_invoice_fax = value
        End Set
    End Property

    Public Property str_invoice_email() As String
        Get
            Return Me._str_invoice_email
        End Get
        Set(value As String)
            Me._str_invoice_email = value
        End Set
    End Property

    Public Property str_comment() As String
        Get
            Return Me._str_comment
        End Get
        Set(value As String)
            Me._str_comment = value
        End Set
    End Property

    ''' <summary>
    ''' Held as free text; this class does no lookup of the value.
    ''' </summary>
    Public Property str_pricelist() As String
        Get
            Return Me._str_pricelist
        End Get
        Set(value As String)
            Me._str_pricelist = value
        End Set
    End Property

    ''' <summary>
    ''' Also a String, so a flag value such as "0" or "1" is kept as text and not mapped to a
    ''' Boolean.
    ''' </summary>
    Public Property int_private_customer() As String
        Get
            Return Me._int_private_customer
        End Get
        Set(value As String)
            Me._int_private_customer = value
        End Set
    End Property

    ''' <summary>
    ''' Same as int_private_customer: text only, with no numeric range enforced.
    ''' </summary>
    Public Property int_buildservice() As String
        Get
            Return Me._int_buildservice
        End Get
        Set(value As String)
            Me._int_buildservice = value
        End Set
    End Property

    Public Property str_companycodetext() As String
        Get
            Return Me._str_companycodetext
        End Get
        Set(value As String)
            Me._str_companycodetext = value
        End Set
    End Property

    ''' <summary>
    ''' As with every property here, a Nothing value is left out when serialized, and a missing
    ''' element leaves the property Nothing after deserialization.
    ''' </summary>
    Public Property str_einvoice_id() As String
        Get
            Return Me._str_einvoice_id
        End Get
        Set(value As String)
            Me._str_einvoice_id = value
        End Set
    End Property
End Class
End Namespace
