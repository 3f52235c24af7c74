// Stands in for the Windows default-endpoint policy (IPolicyConfig): the default device per role is kept in memory.
using NAudio.CoreAudioApi;

namespace RALDEREN.Policy
{
    public enum ERole { eConsole, eMultimedia, eCommunications }

    public class PolicyConfigClient
    {
        public void SetDefaultEndpoint(string devID, ERole eRole) => StandInEndpoints.SetDefault(devID, (Role)eRole);
    }
}
