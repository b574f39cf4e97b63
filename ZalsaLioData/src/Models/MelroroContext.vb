Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration.Conventions

Namespace Models

    ''' <summary>
    ''' The program's EF context on the product's database (database/schema.sql), made from a
    ''' connection string. It never creates or migrates the database.
    ''' </summary>
    Public Class MelroroContext
        Inherits DbContext

        ''' <summary>
        ''' Initializers are registered per context type, and a Shared constructor runs once before
        ''' the type is first used, so the null initializer is in place before any MelroroContext
        ''' touches the database.
        ''' </summary>
        Shared Sub New()
            Database.SetInitializer(Of MelroroContext)(Nothing)
        End Sub

        ''' <summary>
        ''' The string goes straight to DbContext, which accepts either a full connection string or
        ''' a "name=" entry from the configuration file; nothing here checks it.
        ''' </summary>
        Public Sub New(dsn As String)
            MyBase.New(dsn)
        End Sub

        ''' <summary>
        ''' DbContext assigns every public DbSet property when it is constructed and adds each
        ''' entity type to the model. Because of OnModelCreating, the table name is the class name:
        ''' for example, imported_price reads from table imported_price.
        ''' </summary>
        Public Overridable Property external_sync_config As DbSet(Of external_sync_config)
        Public Overridable Property meta_setting As DbSet(Of meta_setting)
        Public Overridable Property workorder As DbSet(Of workorder)
        Public Overridable Property workorderview As DbSet(Of workorderview)
        Public Overridable Property project As DbSet(Of project)
        Public Overridable Property projectview As DbSet(Of projectview)
        Public Overridable Property company As DbSet(Of company)
        Public Overridable Property article As DbSet(Of article)
        Public Overridable Property article_imported_link As DbSet(Of article_imported_link)
        Public Overridable Property object_value As DbSet(Of object_value)
        Public Overridable Property imported_article As DbSet(Of imported_article)
        Public Overridable Property imported_price As DbSet(Of imported_price)
        Public Overridable Property imported_pricelist As DbSet(Of imported_pricelist)
        Public Overridable Property imported_supplier As DbSet(Of imported_supplier)
        Public Overridable Property imported_customer As DbSet(Of imported_customer)
        Public Overridable Property imported_invoice As DbSet(Of imported_invoice)
        Public Overridable Property imported_supplierinvoice As DbSet(Of imported_supplierinvoice)
        Public Overridable Property imported_supplierinvoice_payment As DbSet(Of imported_supplierinvoice_payment)
        Public Overridable Property imported_discount As DbSet(Of imported_discount)
        Public Overridable Property imported_voucher As DbSet(Of imported_voucher)
        Public Overridable Property imported_project As DbSet(Of imported_project)
        Public Overridable Property imported_article_alias As DbSet(Of imported_article_alias)
        Public Overridable Property imported_account As DbSet(Of imported_account)
        Public Overridable Property supplierinvoice As DbSet(Of supplierinvoice)
        Public Overridable Property supplierinvoice_gram As DbSet(Of supplierinvoice_gram)
        Public Overridable Property supplierinvoice_model As DbSet(Of supplierinvoice_model)

        ''' <summary>
        ''' EF calls this once per context type and caches the model, so RekylContext, which
        ''' inherits it, gets the same singular names. Without the removal, article would be looked
        ''' for in a table named articles.
        ''' </summary>
        Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
            ' Tables are named in the singular, as the classes.
            modelBuilder.Conventions.Remove(Of PluralizingTableNameConvention)()
        End Sub
    End Class

    ''' <summary>
    ''' The same context under the program's other name for it.
    ''' </summary>
    Public Class RekylContext
        Inherits MelroroContext

        ''' <summary>
        ''' EF treats RekylContext as a separate type, so it needs its own null initializer. The
        ''' base registration covers only MelroroContext, and without this line EF's default
        ''' initializer would apply to RekylContext.
        ''' </summary>
        Shared Sub New()
            Database.SetInitializer(Of RekylContext)(Nothing)
        End Sub

        ''' <summary>
        ''' RekylContext adds no DbSets, so its model is the same as MelroroContext's.
        ''' </summary>
        Public Sub New(dsn As String)
            MyBase.New(dsn)
        End Sub
    End Class

End Namespace
