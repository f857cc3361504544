namespace Nit.Pelsario.Comm.Command
{
    // Requests of the host (FT Ask). The device answers each with the Response of the same FC.

    /// <summary>Asks the object model; PD carries the two process-data bytes N and X.</summary>
    public class AskObjectModel : Message
    {
        public AskObjectModel() : base(Type.Ask, 0x01, 2) { }
    }

    public class AskFwVersion : Message
    {
        public AskFwVersion() : base(Type.Ask, 0x02, 0) { }
    }

    public class AskHwVersion : Message
    {
        public AskHwVersion() : base(Type.Ask, 0x03, 0) { }
    }

    /// <summary>Asks the size of the device buffer.</summary>
    public class AskBuffer : Message
    {
        public AskBuffer() : base(Type.Ask, 0x04, 0) { }
    }

    /// <summary>Asks the language groups.</summary>
    public class AskLingGroup : Message
    {
        public AskLingGroup() : base(Type.Ask, 0x05, 0) { }
    }

    public class AskConfigurationDescription : Message
    {
        public AskConfigurationDescription() : base(Type.Ask, 0x06, 0) { }
    }

    /// <summary>Asks the state of the device (answered by ResponseStateElement).</summary>
    public class AskStateElement : Message
    {
        public AskStateElement() : base(Type.Ask, 0x09, 0) { }
    }
}
