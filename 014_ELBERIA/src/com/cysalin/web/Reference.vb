Option Strict On
Option Explicit On

Namespace com.cysalin.web
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub AggiornaRecordCompletedEventHandler(ByVal sender As Object, ByVal e As AggiornaRecordCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub AggiornaRecordSetCompletedEventHandler(ByVal sender As Object, ByVal e As AggiornaRecordSetCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub ApplicaCancellazioniCompletedEventHandler(ByVal sender As Object, ByVal e As ApplicaCancellazioniCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub EseguiCommandCompletedEventHandler(ByVal sender As Object, ByVal e As EseguiCommandCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub SELTAREN_AggiornaRecordSetCompletedEventHandler(ByVal sender As Object, ByVal e As SELTAREN_AggiornaRecordSetCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub SELTAREN_ApplicaCancellazioniCompletedEventHandler(ByVal sender As Object, ByVal e As SELTAREN_ApplicaCancellazioniCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub GetInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetInfoCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub GetTockenCompletedEventHandler(ByVal sender As Object, ByVal e As GetTockenCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub LeggiPageRecordSetCompletedEventHandler(ByVal sender As Object, ByVal e As LeggiPageRecordSetCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub LeggiRecordCompletedEventHandler(ByVal sender As Object, ByVal e As LeggiRecordCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub LeggiRecordSetCompletedEventHandler(ByVal sender As Object, ByVal e As LeggiRecordSetCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub LeggiSchemaCompletedEventHandler(ByVal sender As Object, ByVal e As LeggiSchemaCompletedEventArgs)
    
    '''<remarks/>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")> _
    Public Delegate Sub UtentiReteCompletedEventHandler(ByVal sender As Object, ByVal e As UtentiReteCompletedEventArgs)
End Namespace
