using System;

using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

[System.CodeDom.Compiler.GeneratedCodeAttribute("btc", "2.0.50727.3038")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public class pelsario {
    
    private pelsarioDevice deviceField;
    
    private pelsarioFirmware firmwareField;
    
    private pelsarioUpgrade upgradeField;
    
    public pelsarioDevice device {
        get {
            return this.deviceField;
        }
        set {
            this.deviceField = value;
        }
    }
    
    public pelsarioFirmware firmware {
        get {
            return this.firmwareField;
        }
        set {
            this.firmwareField = value;
        }
    }
    
    public pelsarioUpgrade upgrade {
        get {
            return this.upgradeField;
        }
        set {
            this.upgradeField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("btc", "2.0.50727.3038")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
public class pelsarioDevice {
    
    private byte moduleidField;
    
    private int buffdimField;
    
    private uint baseAddrField;
    
    public byte moduleid {
        get {
            return this.moduleidField;
        }
        set {
            this.moduleidField = value;
        }
    }
    
    public int buffdim {
        get {
            return this.buffdimField;
        }
        set {
            this.buffdimField = value;
        }
    }

    public UInt32 baseAddr {
        get {
            return this.baseAddrField;
        }
        set {
            this.baseAddrField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("btc", "2.0.50727.3038")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
public class pelsarioFirmware {
    
    private string pathnameField;
    
    private byte fileversionField;
    
    private byte filereleaseField;
    
    private byte filebuildField;
    
    public string pathname {
        get {
            return this.pathnameField;
        }
        set {
            this.pathnameField = value;
        }
    }
    
    public byte fileversion {
        get {
            return this.fileversionField;
        }
        set {
            this.fileversionField = value;
        }
    }
    
    public byte filerelease {
        get {
            return this.filereleaseField;
        }
        set {
            this.filereleaseField = value;
        }
    }
    
    public byte filebuild {
        get {
            return this.filebuildField;
        }
        set {
            this.filebuildField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("btc", "2.0.50727.3038")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
public class pelsarioUpgrade {
    
    private bool nocheckField;
    
    private int progressstepsField;
    
    public bool nocheck {
        get {
            return this.nocheckField;
        }
        set {
            this.nocheckField = value;
        }
    }
    
    public int progresssteps {
        get {
            return this.progressstepsField;
        }
        set {
            this.progressstepsField = value;
        }
    }
}
