/*
 * Five internal void callback types that take no parameters; handlers get no arguments, so any
 * changed data must be read separately.
 */
namespace TorreVio {

    internal delegate void StreamAudioAvailableDelegate();
    internal delegate void StreamAudioOutAvailableDelegate();
    internal delegate void StreamGroupInfoChangeDelegate();
    internal delegate void StreamGroupTimeChangeDelegate();
    internal delegate void TextSourceInfoChangeDelegate();
}
