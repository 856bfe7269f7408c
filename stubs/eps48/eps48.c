/*
 * Stand-in for the native EPS48 driver library (EPS48.dll, not to be had here) and for the
 * payment terminal behind it. It is not the real driver: it has the seven exports that
 * src/Eps48Driver.vb declares, and a plain terminal that builds its answers from the request
 * and from its own record of what it did since the last closing (../../../shared/TERMINAL.md
 * gives the messages). gcc builds it into libEPS48.so beside the assemblies (eps48.targets).
 */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MSG_LEN 1021
#define QUEUE_LEN 32

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int inited, running, link_status, send_status;

/* Answers waiting for the caller, each ready about a second after its request. */
static struct { char text[MSG_LEN + 1]; double ready; } queue[QUEUE_LEN];
static int queue_head, queue_count;

/* The terminal's own state. */
static const char terminal_id[] = "29001234";
static long receipt_counter;
static char last_final[MSG_LEN + 1];
static char date_now[9], time_now[7];

static double seconds(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec + ts.tv_nsec / 1e9;
}

/* Writes text at a 1-based position, as Mid counts, without its terminating zero. */
static void put(char *msg, int pos, const char *text)
{
    memcpy(msg + pos - 1, text, strlen(text));
}

/* A message of len spaces. */
static char *blank(char *msg, int len)
{
    memset(msg, ' ', len);
    msg[len] = 0;
    return msg;
}

/* Copies n characters of the request from a 1-based position; past its end come spaces. */
static char *field(const char *req, int len, int pos, int n, char *out)
{
    for (int i = 0; i < n; i++)
        out[i] = pos - 1 + i < len ? req[pos - 1 + i] : ' ';
    out[n] = 0;
    return out;
}

/* "EUR" and the amount right-aligned in width characters: 1250 gives "EUR   12,50" for 8. */
static char *eur(long cents, int width, char *out)
{
    char num[24];
    snprintf(num, sizeof num, "%ld,%02ld", cents / 100, cents % 100);
    snprintf(out, 32, "EUR%*s", width, num);
    return out;
}

static char *next_receipt(char *out)
{
    snprintf(out, 7, "%06ld", ++receipt_counter);
    return out;
}

/* Queues an answer; the last final answer (not J, V or the repeat itself) is kept for A10W. */
static void answer(const char *msg)
{
    int at = (queue_head + queue_count) % QUEUE_LEN;
    if (queue_count == QUEUE_LEN)
        return;
    snprintf(queue[at].text, MSG_LEN + 1, "%s", msg);
    queue[at].ready = seconds() + 1.0;
    queue_count++;
    if (strchr("PMNTU", msg[0]) && !(msg[0] == 'P' && msg[3] == 'W'))
        snprintf(last_final, sizeof last_final, "%s", msg);
}

static void refuse(const char *reason)
{
    char msg[MSG_LEN + 1];
    blank(msg, 20)[0] = 'N';
    put(msg, 5, reason);
    answer(msg);
}

/* P header: status, terminal id, receipt, date, time and the display text at 45-60. */
static char *p_msg(char *msg, int len, char status, const char *receipt, const char *text)
{
    blank(msg, len)[0] = 'P';
    msg[3] = status;
    put(msg, 5, terminal_id);
    put(msg, 14, receipt);
    put(msg, 28, date_now);
    put(msg, 37, time_now);
    put(msg, 45, text);
    return msg;
}

/* A journal message of three 33-character lines. */
static void journal(const char *what, const char *receipt, long cents)
{
    char msg[MSG_LEN + 1], line[40], amount[32];
    blank(msg, 105)[0] = 'J';
    snprintf(line, sizeof line, "%-16s Beleg-Nr. %s", what, receipt);
    put(msg, 5, line);
    snprintf(line, sizeof line, "Tid %s  %s %s", terminal_id, date_now, time_now);
    put(msg, 39, line);
    snprintf(line, sizeof line, "Betrag %s", eur(cents, 10, amount));
    put(msg, 73, line);
    answer(msg);
}

static void payment(long cents)
{
    char msg[MSG_LEN + 1], receipt[7], text[32], amount[32];
    answer("V00A Karte einf}hren");
    next_receipt(receipt);
    snprintf(text, sizeof text, "B-K  %s", eur(cents, 8, amount));
    p_msg(msg, 96, '0', receipt, text);
    msg[62] = '1';
    put(msg, 64, "Maestro  PAN ****0815   12/28 D01");
    answer(msg);
    journal("KAUF B-K", receipt, cents);
}

/* Answers a request as the terminal would. */
static void terminal(const char *req, int len)
{
    char buf[MSG_LEN + 1];
    time_t t = time(NULL);
    strftime(date_now, sizeof date_now, "%Y%m%d", localtime(&t));
    strftime(time_now, sizeof time_now, "%H%M%S", localtime(&t));

    if (!strncmp(req, "A11U", 4))
        payment(atol(field(req, len, 5, 8, buf)));
    else
        refuse("FUNKTION UNBEK.");
}

short EPS48_InitProtEx(short port, short baudrate, char *fifo, short fifolen)
{
    if (port < 1)
        return -1;
    pthread_mutex_lock(&lock);
    inited = 1;
    running = 0;
    queue_count = 0;
    pthread_mutex_unlock(&lock);
    return 0;
}

short EPS48_StartProt(void)
{
    short ret = -2;
    pthread_mutex_lock(&lock);
    if (inited) {
        running = 1;
        ret = 0;
    }
    pthread_mutex_unlock(&lock);
    return ret;
}

short EPS48_StopProt(void)
{
    pthread_mutex_lock(&lock);
    inited = running = link_status = 0;
    queue_count = 0;
    pthread_mutex_unlock(&lock);
    return 0;
}

short EPS48_SetStatus(short status)
{
    pthread_mutex_lock(&lock);
    link_status = status;
    pthread_mutex_unlock(&lock);
    return 0;
}

short EPS48_Send(char *msg, short len)
{
    short ret = -3;
    pthread_mutex_lock(&lock);
    if (running) {
        send_status = 1;
        terminal(msg, len);
        ret = 0;
    }
    pthread_mutex_unlock(&lock);
    return ret;
}

/* The send counts as done at the first look; *state is the number of answers ready. */
short EPS48_GetStatus(short *state, short *status)
{
    short ret;
    double now = seconds();
    pthread_mutex_lock(&lock);
    if (send_status == 1)
        send_status = 0;
    *status = send_status;
    *state = 0;
    for (int i = 0; i < queue_count && queue[(queue_head + i) % QUEUE_LEN].ready <= now; i++)
        (*state)++;
    ret = running ? link_status : 0;
    pthread_mutex_unlock(&lock);
    return ret;
}

int EPS48_Receive(char *buf, int len)
{
    int n = 0;
    pthread_mutex_lock(&lock);
    if (queue_count > 0 && queue[queue_head].ready <= seconds()) {
        n = strlen(queue[queue_head].text);
        if (n > len)
            n = len;
        memcpy(buf, queue[queue_head].text, n);
        if (n < len)
            buf[n] = 0;
        queue_head = (queue_head + 1) % QUEUE_LEN;
        queue_count--;
    }
    pthread_mutex_unlock(&lock);
    return n;
}
