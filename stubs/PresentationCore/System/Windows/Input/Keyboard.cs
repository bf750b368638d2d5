// Stand-in for System.Windows.Input.Keyboard (PresentationCore, absent in Mono): the e-mail uploader (017) asks whether
// Ctrl is held when a save starts; a process without WPF has no keyboard device, so no key is down.
namespace System.Windows.Input
{
    public static class Keyboard
    {
        public static bool IsKeyDown(Key key) => false;
    }
}
