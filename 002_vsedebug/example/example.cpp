#include <cstdio>
#include <vector>

struct Point
{
    int x;
    int y;
};

class Counter
{
public:
    int count;
    Point origin;
    std::vector<int> values;

    void Run()
    {
        int step = 2;               // how far each value grows
        Point p = { 3, 4 };
        /* move the point */ p.x += step;
        for (int i = 0; i < 12; i++)
            values.push_back(i * step);
        count = (int)values.size();
        printf("%d values\n", count);
    }
};

int main()
{
    Counter counter = { 0, { 1, 1 } };
    counter.Run();
    return 0;
}
