namespace ASCOM.TelvoNo.CameraSDK
{
    /// <summary>
    /// A supported camera that a backend found attached: its SDK, device id and model name, as the setup form lists
    /// them.
    /// </summary>
    public class CameraDeviceInfo
    {
        public CameraDeviceInfo(string provider, string id, string modelName)
        {
            this.Provider = provider;
            this.Id = id;
            this.ModelName = modelName;
        }

        public string Provider { get; }

        public string Id { get; }

        public string ModelName { get; }

        public override string ToString() => $"{this.ModelName} ({this.Provider} {this.Id})";
    }
}
