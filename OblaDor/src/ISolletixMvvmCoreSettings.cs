/*
 * Declares read-write settings: a flag for lazy view-model loading and a default view-model path
 * string.
 */
namespace OblaDor
{
    public interface ISolletixMvvmCoreSettings
    {
        bool IsLazyViewModelLoading { get; set; }

        string DefaultViewModelPath { get; set; }
    }
}
