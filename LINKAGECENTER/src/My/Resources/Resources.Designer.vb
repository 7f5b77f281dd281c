Namespace My.Resources
    
    '''<summary>
    '''  ตัวแก้ไขสตริงที่แปลแล้ว ฯลฯ สำหรับทรัพยากรข้อมูลที่เปลี่ยน
    '''  ชื่อได้อย่างปลอดภัย
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  คืนค่าอินสแตนซ์ ResourceManager ที่แคชไว้ซึ่งใช้โดยคลาสนี้
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LINKAGECENTER.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  แทนที่คุณสมบัติ CurrentUICulture ของเธรดปัจจุบันสำหรับทั้งหมดที่
        '''  ใช้การค้นหาทรัพยากรซึ่งมีการเข้าถึงความเป็นเจ้าของของคลาสที่มีการผูกมัดกับเนมสเปซนี้
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace
