/*
 * Declares the delegate types for a received bitmap and for argument-less USB notifications.
 */
using System.Drawing;

public delegate void ImageReceivedEventHandler(Bitmap bmp);

public delegate void UsbSimpleEventHandler();
