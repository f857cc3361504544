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
public class FWValidation {
    
    private FWValidationFirmware firmwareField;
    
    private FWValidationValidation validationField;
    
    public FWValidationFirmware firmware {
        get {
            return this.firmwareField;
        }
        set {
            this.firmwareField = value;
        }
    }
    
    public FWValidationValidation validation {
        get {
            return this.validationField;
        }
        set {
            this.validationField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("btc", "2.0.50727.3038")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
public class FWValidationFirmware {
    
    private byte objModelField;
    
    private byte fWversionField;
    
    private byte fWreleaseField;
    
    private byte fWbuildField;
    
    private byte stateField;
    
    public byte objModel {
        get {
            return this.objModelField;
        }
        set {
            this.objModelField = value;
        }
    }
    
    public byte FWversion {
        get {
            return this.fWversionField;
        }
        set {
            this.fWversionField = value;
        }
    }
    
    public byte FWrelease {
        get {
            return this.fWreleaseField;
        }
        set {
            this.fWreleaseField = value;
        }
    }
    
    public byte FWbuild {
        get {
            return this.fWbuildField;
        }
        set {
            this.fWbuildField = value;
        }
    }
    
    public byte state {
        get {
            return this.stateField;
        }
        set {
            this.stateField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("btc", "2.0.50727.3038")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
public class FWValidationValidation {
    
    private bool nocheckField;
    
    public bool nocheck {
        get {
            return this.nocheckField;
        }
        set {
            this.nocheckField = value;
        }
    }
}
