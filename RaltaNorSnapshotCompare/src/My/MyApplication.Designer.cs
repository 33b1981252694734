namespace RaltaNor.SnapshotCompare.My {
    using Microsoft.VisualBasic.ApplicationServices;
    
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    internal class MyApplication : ApplicationBase {
        public MyApplication() : 
                base() {
        }
    }
}
