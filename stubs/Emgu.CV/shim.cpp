// Stands in for Emgu CV's native side: the C functions that the managed Emgu.CV stand-in calls,
// handing chessboard detection, calibration, pose, projection, undistortion and a few image
// operations on to Debian's OpenCV 4. Each returns 0 on success, -1 after an OpenCV error
// (the message is kept for ecv_last_error).
#include <opencv2/calib3d.hpp>
#include <opencv2/imgproc.hpp>
#include <string>
#include <vector>

using namespace cv;
static thread_local std::string lastError;

#define GUARD(...) try { __VA_ARGS__; return 0; } catch (const std::exception& e) { lastError = e.what(); return -1; }

static std::vector<Point3f> obj3(int n, const float* p) {
    std::vector<Point3f> v(n);
    for (int i = 0; i < n; i++) v[i] = Point3f(p[3 * i], p[3 * i + 1], p[3 * i + 2]);
    return v;
}
static std::vector<Point2f> pts2(int n, const float* p) {
    std::vector<Point2f> v(n);
    for (int i = 0; i < n; i++) v[i] = Point2f(p[2 * i], p[2 * i + 1]);
    return v;
}
static void put2(const std::vector<Point2f>& v, float* out) {
    for (size_t i = 0; i < v.size(); i++) { out[2 * i] = v[i].x; out[2 * i + 1] = v[i].y; }
}

extern "C" {

const char* ecv_last_error() { return lastError.c_str(); }

int ecv_find_chessboard(const unsigned char* gray, int rows, int cols, int pw, int ph, int flags, float* corners, int* found) {
    GUARD(
        Mat img(rows, cols, CV_8UC1, (void*)gray);
        std::vector<Point2f> c;
        *found = findChessboardCorners(img, Size(pw, ph), c, flags) ? 1 : 0;
        if (*found) put2(c, corners);
    )
}

int ecv_calibrate(int views, const int* counts, const float* obj, const float* img, int w, int h,
                  double* K, double* dist, int flags, int maxIter, double eps,
                  double* rvecs, double* tvecs, double* rms) {
    GUARD(
        std::vector<std::vector<Point3f>> o(views);
        std::vector<std::vector<Point2f>> p(views);
        for (int v = 0, at = 0; v < views; at += counts[v], v++) {
            o[v] = obj3(counts[v], obj + 3 * at);
            p[v] = pts2(counts[v], img + 2 * at);
        }
        Mat k(3, 3, CV_64F, K), d(5, 1, CV_64F, dist);
        std::vector<Mat> r, t;
        *rms = calibrateCamera(o, p, Size(w, h), k, d, r, t, flags,
                               TermCriteria(TermCriteria::COUNT + TermCriteria::EPS, maxIter, eps));
        for (int v = 0; v < views; v++)
            for (int i = 0; i < 3; i++) { rvecs[3 * v + i] = r[v].at<double>(i); tvecs[3 * v + i] = t[v].at<double>(i); }
    )
}

int ecv_stereo_calibrate(int views, const int* counts, const float* obj, const float* img1, const float* img2, int w, int h,
                         double* K1, double* dist1, double* K2, double* dist2, int flags, int maxIter, double eps,
                         double* rvec, double* tvec, double* rms) {
    GUARD(
        std::vector<std::vector<Point3f>> o(views);
        std::vector<std::vector<Point2f>> p1(views), p2(views);
        for (int v = 0, at = 0; v < views; at += counts[v], v++) {
            o[v] = obj3(counts[v], obj + 3 * at);
            p1[v] = pts2(counts[v], img1 + 2 * at);
            p2[v] = pts2(counts[v], img2 + 2 * at);
        }
        Mat k1(3, 3, CV_64F, K1), d1(5, 1, CV_64F, dist1), k2(3, 3, CV_64F, K2), d2(5, 1, CV_64F, dist2);
        Mat R, T, E, F, r(3, 1, CV_64F, rvec);
        *rms = stereoCalibrate(o, p1, p2, k1, d1, k2, d2, Size(w, h), R, T, E, F, flags,
                               TermCriteria(TermCriteria::COUNT + TermCriteria::EPS, maxIter, eps));
        Rodrigues(R, r);
        for (int i = 0; i < 3; i++) tvec[i] = T.at<double>(i);
    )
}

int ecv_project(int n, const float* obj, const double* rvec, const double* tvec, const double* K, const double* dist, float* out) {
    GUARD(
        std::vector<Point2f> p;
        projectPoints(obj3(n, obj), Mat(3, 1, CV_64F, (void*)rvec), Mat(3, 1, CV_64F, (void*)tvec),
                      Mat(3, 3, CV_64F, (void*)K), Mat(5, 1, CV_64F, (void*)dist), p);
        put2(p, out);
    )
}

int ecv_solve_pnp(int n, const float* obj, const float* img, const double* K, const double* dist, double* rvec, double* tvec) {
    GUARD(
        Mat r(3, 1, CV_64F, rvec), t(3, 1, CV_64F, tvec);
        solvePnP(obj3(n, obj), pts2(n, img), Mat(3, 3, CV_64F, (void*)K), Mat(5, 1, CV_64F, (void*)dist), r, t);
    )
}

int ecv_undistort_points(int n, const float* in, const double* K, const double* dist, const double* R, const double* P, float* out) {
    GUARD(
        std::vector<Point2f> p;
        undistortPoints(pts2(n, in), p, Mat(3, 3, CV_64F, (void*)K), Mat(5, 1, CV_64F, (void*)dist),
                        R ? Mat(3, 3, CV_64F, (void*)R) : Mat(), P ? Mat(3, 3, CV_64F, (void*)P) : Mat());
        put2(p, out);
    )
}

int ecv_undistort_image(const unsigned char* src, unsigned char* dst, int rows, int cols, int ch, const double* K, const double* dist) {
    GUARD(
        Mat d(rows, cols, CV_8UC(ch), dst);
        undistort(Mat(rows, cols, CV_8UC(ch), (void*)src), d, Mat(3, 3, CV_64F, (void*)K), Mat(5, 1, CV_64F, (void*)dist));
    )
}

int ecv_rodrigues(const double* rvec, double* R) {
    GUARD(
        Mat m(3, 3, CV_64F, R);
        Rodrigues(Mat(3, 1, CV_64F, (void*)rvec), m);
    )
}

int ecv_invert(const double* src, double* dst, int n, int method, double* result) {
    GUARD(
        Mat d(n, n, CV_64F, dst);
        *result = invert(Mat(n, n, CV_64F, (void*)src), d, method);
    )
}

int ecv_resize(const unsigned char* src, int rows, int cols, int ch, unsigned char* dst, int nrows, int ncols, int interp) {
    GUARD(
        Mat d(nrows, ncols, CV_8UC(ch), dst);
        resize(Mat(rows, cols, CV_8UC(ch), (void*)src), d, Size(ncols, nrows), 0, 0, interp);
    )
}

int ecv_equalize_hist(unsigned char* data, int rows, int cols, int ch) {
    GUARD(
        Mat m(rows, cols, CV_8UC(ch), data);
        std::vector<Mat> planes;
        split(m, planes);
        for (auto& p : planes) equalizeHist(p, p);
        merge(planes, m);
    )
}

}
