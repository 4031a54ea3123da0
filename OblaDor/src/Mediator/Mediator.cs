/*
 * A single shared instance keeps callbacks in lists keyed by message. Register appends to a key's
 * list, and NotifyColleagues calls each callback of that key with the arguments. The UnRegister
 * methods drop all keys, one key, or the callbacks that match. Every access to the dictionary is
 * locked on it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaDor.Interfaces;

namespace OblaDor.Mediator
{
    /// <summary>
    /// Passes messages between view models: callbacks registered for a message key are called
    /// when a colleague notifies that key.
    /// </summary>
    public class Mediator : IMediator
    {
        private static readonly Mediator _instance = new Mediator();
        private readonly Dictionary<object, List<Action<object>>> _callbacks = new Dictionary<object, List<Action<object>>>();

        public static IMediator Instance { get { return _instance; } }

        public void Register(object i_Message, Action<object> i_Callback)
        {
            lock (_callbacks)
            {
                List<Action<object>> list;
                // A key gets its list on first registration. Registering the same callback twice
                // adds it twice, so it then runs twice per notification.
                if (!_callbacks.TryGetValue(i_Message, out list))
                    _callbacks[i_Message] = list = new List<Action<object>>();
                list.Add(i_Callback);
            }
        }

        public int GetKeyCallbackCount(object i_Key)
        {
            lock (_callbacks)
            {
                List<Action<object>> list;
                return _callbacks.TryGetValue(i_Key, out list) ? list.Count : 0;
            }
        }

        public void NotifyColleagues(object i_Message, object i_Args)
        {
            Action<object>[] targets;
            lock (_callbacks)
            {
                List<Action<object>> list;
                if (!_callbacks.TryGetValue(i_Message, out list))
                    return;
                // The list is copied inside the lock and the callbacks run outside it. Other
                // threads are not blocked while callbacks run, and a callback that changes
                // registrations does not alter the loop.
                targets = list.ToArray();
            }
            foreach (var callback in targets)
                callback(i_Args);
        }

        public void UnRegister()
        {
            lock (_callbacks)
                _callbacks.Clear();
        }

        public void UnRegister(object i_Key)
        {
            lock (_callbacks)
                _callbacks.Remove(i_Key);
        }

        public void UnRegisterObject(object i_Obj)
        {
            // Removes every callback whose delegate Target is that object.
            Remove(c => c.Target == i_Obj);
        }

        public void UnRegister(Action<object> i_Callback)
        {
            Remove(c => c == i_Callback);
        }

        private void Remove(Predicate<Action<object>> match)
        {
            lock (_callbacks)
            {
                foreach (var list in _callbacks.Values)
                    list.RemoveAll(match);
                // Keys left with no callbacks are removed, so their count reads 0 and a
                // notification returns early. The keys are collected into a list first because the
                // dictionary cannot change while it is enumerated.
                foreach (var key in _callbacks.Where(p => p.Value.Count == 0).Select(p => p.Key).ToList())
                    _callbacks.Remove(key);
            }
        }
    }
}
