/*
 * Lists how the SDK was initialized; a default-valued field reads as Uninitialized.
 */
namespace TorreVio {

    internal enum SdkInitMode {
        Uninitialized = 0,
        Gui = 1,
        Service = 2
    }
}
