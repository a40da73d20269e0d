/*
 * Reads the input and output variable lists and the metadata from a botflow given as a string.
 */
using NorroVex;

namespace FoxCentral.Web.Helpers;

public interface IBotflowContentHelper
{
    List<CVar> GetInputAndOutputVariableList(string botflow);
    List<CVar> GetInputVariableList(string botflow);
    List<CVar> GetOutputVariableList(string botflow);
    CBotflowMetaData GetBotflowMetadata(string botflow);
}
