namespace My
{
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    internal sealed class MyProject
    {
        [global::System.ThreadStaticAttribute()]
        private static global::My.MyApplication application;
        
        [global::System.ThreadStaticAttribute()]
        private static global::My.MyComputer computer;
        
        [global::System.ThreadStaticAttribute()]
        private static global::Microsoft.VisualBasic.ApplicationServices.User user;
        
        public static global::My.MyApplication Application
        {
            [global::System.Diagnostics.DebuggerStepThroughAttribute()]
            get
            {
                if ((application == null))
                {
                    application = new global::My.MyApplication();
                }
                return application;
            }
        }
        
        public static global::My.MyComputer Computer
        {
            [global::System.Diagnostics.DebuggerStepThroughAttribute()]
            get
            {
                if ((computer == null))
                {
                    computer = new global::My.MyComputer();
                }
                return computer;
            }
        }
        
        public static global::Microsoft.VisualBasic.ApplicationServices.User User
        {
            [global::System.Diagnostics.DebuggerStepThroughAttribute()]
            get
            {
                if ((user == null))
                {
                    user = new global::Microsoft.VisualBasic.ApplicationServices.User();
                }
                return user;
            }
        }
    }
}

namespace My
{
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    internal class MyApplication : global::Microsoft.VisualBasic.ApplicationServices.ApplicationBase
    {
    }
}

namespace My
{
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    internal class MyComputer : global::Microsoft.VisualBasic.Devices.Computer
    {
    }
}
