namespace Usb30 { static class RC4 {} }
