/*
 * One process-wide static flag, false until some code sets it.
 */
namespace MireRa.Class
{
    static class UploadStatus
    {
        public static bool UploadSucess;
    }
}
