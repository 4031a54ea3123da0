/*
 * Tests the Unity container that IoCContainer.Create builds from three assemblies, and how the
 * lifetimes it assigns follow the ASP.NET request and session that TestWeb makes current. Inside a
 * request, services are shared for the whole session and controllers within one request; outside
 * any request every resolution is new. Dispose clears HttpContext.Current, so no test inherits
 * another's request.
 */
using System;
using Microsoft.Practices.Unity;
using QDAS;
using RENVATEC.Service;
using RENVATEC.Service.Interfaces;
using RENVATEC.Spa.Controllers;
using RENVATEC.Unity;
using RENVATEC.Unity.Attributes;
using Service.Pulse;
using Xunit;

namespace RENVATECSpaControllers.Tests
{
    public class IoCContainerTests : IDisposable
    {
        /// <summary>
        /// Built per test instance, so cached instances do not carry over from one test to the
        /// next.
        /// </summary>
        private readonly IUnityContainer container = IoCContainer.Create(typeof(BreezeController).Assembly, typeof(QDASService).Assembly, typeof(PulseService).Assembly);

        public IoCContainerTests()
        {
            // The Q-DAS client reads its endpoint from the configuration, which Mono cannot read
            // while a request made up by a test is current.
            container.RegisterInstance(new Moq.Mock<IQDASService>().Object);
        }

        public void Dispose()
        {
            System.Web.HttpContext.Current = null;
        }

        [Fact]
        public void ServicesLiveAsLongAsTheirSessionAndTheControllerForOneRequest()
        {
            var first = TestWeb.NewSession();
            TestWeb.Request(first);
            var controller = container.Resolve<BreezeController>();
            var data = container.Resolve<IMMSDataService>();
            Assert.IsType<MMSDataService>(data);
            Assert.Same(data, container.Resolve<MMSDataService>()); // the interface and the class share it
            Assert.Same(controller, container.Resolve<BreezeController>());

            TestWeb.Request(first); // the next request of the same session
            // BreezeController's attribute asks for a container-controlled lifetime, yet the next
            // request gets a new controller, in line with GetLifetime returning Request for
            // controllers.
            Assert.NotSame(controller, container.Resolve<BreezeController>()); // [IoC(ContainerControlled)] notwithstanding
            Assert.Same(data, container.Resolve<IMMSDataService>());

            TestWeb.Request(TestWeb.NewSession()); // another user
            // A new session gets its own data service.
            Assert.NotSame(data, container.Resolve<IMMSDataService>());
        }

        [Fact]
        public void LifetimesFollowTheAttribute()
        {
            // GetLifetime takes the type and its attribute: a service keeps the attribute's
            // lifetime, a service given no attribute gets Session, and both controllers get
            // Request whatever their attribute says.
            Assert.Equal(IocLifetime.ContainerControlled, IoCContainer.GetLifetime(typeof(SPFService), new IoCAttribute { Lifetime = IocLifetime.ContainerControlled }));
            Assert.Equal(IocLifetime.Session, IoCContainer.GetLifetime(typeof(PulseBrokerService), null));
            Assert.Equal(IocLifetime.Request, IoCContainer.GetLifetime(typeof(BreezeController), new IoCAttribute { Lifetime = IocLifetime.ContainerControlled }));
            Assert.Equal(IocLifetime.Request, IoCContainer.GetLifetime(typeof(HotTowelController), new IoCAttribute { Lifetime = IocLifetime.Transient }));
        }

        [Fact]
        public void OutsideARequestEachResolutionIsNew()
        {
            // With no current request there is no session or request to scope instances to.
            System.Web.HttpContext.Current = null;
            Assert.NotSame(container.Resolve<IMMSDataService>(), container.Resolve<IMMSDataService>());
        }
    }
}
