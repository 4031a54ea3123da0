/*
 * Defines a two-value enum that distinguishes the loaded state from the unloaded state.
 */
using System.Runtime.CompilerServices;
using System.Windows.Automation;

namespace OblaDor.Base
{
    public enum States
    {
        Loaded,
        Unloaded
    }
}
