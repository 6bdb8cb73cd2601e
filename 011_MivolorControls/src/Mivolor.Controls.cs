/*
 * Carries progress data for reading an image: its name, the total number of steps, the current
 * step and that step's progress, all filled in by the constructor.
 */
namespace Mivolor.Controls
{
public class ReaderProgressEventArgs
{
    public int TotalSteps;

    public int CurrentStep;

    public int CurrentStepProgress;

    public string ImageName;

    public ReaderProgressEventArgs(string p_ImageName, int p_TotalSteps, int p_CurrentStep, int p_CurrentProgress)
    {
        TotalSteps = p_TotalSteps;
        CurrentStep = p_CurrentStep;
        CurrentStepProgress = p_CurrentProgress;
        ImageName = p_ImageName;
    }
}
}
