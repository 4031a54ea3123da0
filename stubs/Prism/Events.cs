// Stand-in for Prism 4's events (Microsoft.Practices.Prism.Events), which NuGet does not serve here:
// only the members that 002 and 010 call. An event aggregator hands out one event object per event
// type; an event keeps its subscribers (weakly unless asked to keep them alive), filters each payload
// and calls the subscriber on the publisher's thread, the subscriber's UI context or a pool thread.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;

namespace Microsoft.Practices.Prism.Events
{
    public enum ThreadOption { PublisherThread, UIThread, BackgroundThread }

    public class SubscriptionToken { }

    public abstract class EventBase
    {
    }

    public interface IEventAggregator
    {
        TEventType GetEvent<TEventType>() where TEventType : EventBase, new();
    }

    public class EventAggregator : IEventAggregator
    {
        private readonly Dictionary<Type, EventBase> mobjEvents = new Dictionary<Type, EventBase>();

        public TEventType GetEvent<TEventType>() where TEventType : EventBase, new()
        {
            lock (mobjEvents)
            {
                if (!mobjEvents.TryGetValue(typeof(TEventType), out var objEvent))
                    mobjEvents[typeof(TEventType)] = objEvent = new TEventType();
                return (TEventType)objEvent;
            }
        }
    }

    public class CompositePresentationEvent<TPayload> : EventBase
    {
        private sealed class Subscription
        {
            public SubscriptionToken Token;
            public Action<TPayload> Strong;
            public WeakReference Target;
            public MethodInfo Method;
            public ThreadOption Option;
            public SynchronizationContext Context;
            /// <summary>
            /// The filter is held strongly even for a weak subscription, whereas Prism 4 keeps a
            /// weak subscriber's filter through a weak reference too.
            /// </summary>
            public Predicate<TPayload> Filter;

            public Action<TPayload> GetAction()
            {
                if (Strong != null) return Strong;
                var target = Target.Target;
                return target == null ? null : (Action<TPayload>)Delegate.CreateDelegate(typeof(Action<TPayload>), target, Method);
            }
        }

        private readonly List<Subscription> mobjSubscriptions = new List<Subscription>();

        public SubscriptionToken Subscribe(Action<TPayload> action) => Subscribe(action, ThreadOption.PublisherThread);
        public SubscriptionToken Subscribe(Action<TPayload> action, ThreadOption threadOption) => Subscribe(action, threadOption, false);
        public SubscriptionToken Subscribe(Action<TPayload> action, bool keepSubscriberReferenceAlive) => Subscribe(action, ThreadOption.PublisherThread, keepSubscriberReferenceAlive);
        public SubscriptionToken Subscribe(Action<TPayload> action, ThreadOption threadOption, bool keepSubscriberReferenceAlive) => Subscribe(action, threadOption, keepSubscriberReferenceAlive, null);

        public virtual SubscriptionToken Subscribe(Action<TPayload> action, ThreadOption threadOption, bool keepSubscriberReferenceAlive, Predicate<TPayload> filter)
        {
            if (action == null) throw new ArgumentNullException(nameof(action));
            // A static method has no target to hold weakly, so it is kept as it is.
            var weak = !keepSubscriberReferenceAlive && action.Target != null;
            var subscription = new Subscription
            {
                Token = new SubscriptionToken(),
                Strong = weak ? null : action,
                Target = weak ? new WeakReference(action.Target) : null,
                Method = action.Method,
                Option = threadOption,
                Context = threadOption == ThreadOption.UIThread ? SynchronizationContext.Current : null,
                Filter = filter
            };
            lock (mobjSubscriptions) mobjSubscriptions.Add(subscription);
            return subscription.Token;
        }

        public virtual void Publish(TPayload payload)
        {
            List<Subscription> objSnapshot;
            lock (mobjSubscriptions)
            {
                mobjSubscriptions.RemoveAll(s => s.Strong == null && !s.Target.IsAlive);
                objSnapshot = mobjSubscriptions.ToList();
            }
            foreach (var subscription in objSnapshot)
            {
                var action = subscription.GetAction();
                if (action == null || (subscription.Filter != null && !subscription.Filter(payload))) continue;
                switch (subscription.Option)
                {
                    case ThreadOption.BackgroundThread:
                        ThreadPool.QueueUserWorkItem(_ => action(payload));
                        break;
                    // A UIThread subscriber is posted to the context that was current when it
                    // subscribed, and it runs inline when there was no such context or the
                    // publisher is already on it; Prism 4 always queues such calls asynchronously
                    // on the application's dispatcher.
                    case ThreadOption.UIThread when subscription.Context != null && subscription.Context != SynchronizationContext.Current:
                        subscription.Context.Post(_ => action(payload), null);
                        break;
                    default:
                        action(payload);
                        break;
                }
            }
        }

        public virtual void Unsubscribe(Action<TPayload> subscriber)
        {
            lock (mobjSubscriptions) mobjSubscriptions.Remove(Find(subscriber));
        }

        public virtual void Unsubscribe(SubscriptionToken token)
        {
            lock (mobjSubscriptions) mobjSubscriptions.RemoveAll(s => s.Token == token);
        }

        public virtual bool Contains(Action<TPayload> subscriber)
        {
            lock (mobjSubscriptions) return Find(subscriber) != null;
        }

        public virtual bool Contains(SubscriptionToken token)
        {
            lock (mobjSubscriptions) return mobjSubscriptions.Any(s => s.Token == token);
        }

        private Subscription Find(Action<TPayload> subscriber) =>
            mobjSubscriptions.FirstOrDefault(s => s.Method == subscriber.Method &&
                (s.Strong != null ? s.Strong.Target : s.Target.Target) == subscriber.Target);
    }
}
