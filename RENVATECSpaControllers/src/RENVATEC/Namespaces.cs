// Namespaces that the controllers' using lines name and that hold nothing of their own.
namespace RENVATEC.Utility { }
namespace RENVATEC.Converter { }
namespace RENVATEC.Unity.Services { }
namespace RENVATEC.Service.Services { }
namespace RENVATEC.Service.DM.Service { }
namespace RENVATEC.Spa.Models { }
namespace RENVATEC.Data.Result { }
namespace RENVATEC.Data.Models.Adapter { }
namespace RENVATEC.Data.Models.Remote { }
