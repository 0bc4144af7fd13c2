namespace Usb30Library { static class SELNODORFileHandler {} }
