namespace Fsm70 {
    public partial class UsbCoreClass {
        private static void ImageStreamingThreadProc() { }
    }
}
