/*
 * Event data that carries one KeyStroke, set by the constructor and exposed as a public field.
 */
using System;
using System.Windows.Interop;

namespace HookLibrary
{
    public class KeyboardHookEventArgs : EventArgs 
    {
        public KeyStroke KeyStroke;
        public KeyboardHookEventArgs(KeyStroke Key)
        {
            this.KeyStroke = Key;
        }   
    }
}
