/*
 * Stand-in for the native EPS48 driver library (EPS48.dll, not to be had here) and for the
 * payment terminal behind it. It is not the real driver: it has the seven exports that
 * src/Eps48Driver.vb declares, and a plain terminal that builds its answers from the request
 * and from its own record of what it did since the last closing, in the message layouts that
 * src/ reads. gcc builds it into libEPS48.so beside the assemblies (eps48.targets).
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

/* The terminal's own state: its record of the transactions since the last closing of each kind. */
static const char terminal_id[] = "29001234";
static long receipt_counter;
static char receipt_no[7] = "000000";
static char last_final[MSG_LEN + 1];
static char date_now[9], time_now[7];

enum { DEBIT_SALE, CREDIT_SALE, REFUND };
static struct trx {
    int kind, brand, reversed, closed;
    long amount;
    char receipt[7], reversal[7], approval[7];
} trx[256];
static int trx_count;

/* The credit card brands, with the exchange rates (in millionths) of their DCC tables. */
static const struct brand {
    const char *name, *code, *number, *bank, *markup;
    struct { const char *text, *code; long rate; } rates[3];
} brands[] = {
    { "Mastercard", "C01", "5413 33XX XXXX 0019", "Mastercard Europe SA", "003,00",
      { { "US-Dollar", "USD", 1083500 }, { "Pfund Sterling", "GBP", 852100 }, { "Schweizer Franken", "CHF", 941200 } } },
    { "Visa Credit", "C03", "4000 12XX XXXX 0010", "Visa Europe Limited", "003,50",
      { { "US-Dollar", "USD", 1085600 }, { "Pfund Sterling", "GBP", 853000 }, { "Yen", "JPY", 162410000 } } },
};
#define MASTERCARD 0
#define VISA 1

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

static char *next_receipt(void)
{
    snprintf(receipt_no, sizeof receipt_no, "%06ld", ++receipt_counter);
    return receipt_no;
}

/* A rate in millionths as width characters with a decimal comma: 1083500 gives "1,083500" for 8. */
static char *rate_text(long rate, int width, char *out)
{
    snprintf(out, 24, "%ld,%06ld000", rate / 1000000, rate % 1000000);
    out[width] = 0;
    return out;
}

/* Adds a sale or refund under the current receipt number to the terminal's record. */
static void record(int kind, int brand, long cents, const char *approval)
{
    struct trx *t = &trx[trx_count++ % 256];
    memset(t, 0, sizeof *t);
    t->kind = kind;
    t->brand = brand;
    t->amount = cents;
    strcpy(t->receipt, receipt_no);
    snprintf(t->approval, sizeof t->approval, "%s", approval);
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

/* P answer of a debit card: status 0 for a sale, S for its reversal. */
static void debit_answer(char status, long cents)
{
    char msg[MSG_LEN + 1], text[32], amount[32];
    snprintf(text, sizeof text, "B-K  %s", eur(cents, 8, amount));
    p_msg(msg, 96, status, receipt_no, text);
    msg[62] = '1';
    put(msg, 64, "Maestro  PAN ****0815   12/28 D01");
    answer(msg);
}

/* M answer of a credit card, with the date block that a reversal takes its values from. */
static void credit_answer(char status, int brand, const char *text, long cents, const char *approval)
{
    char msg[MSG_LEN + 1], amount[16];
    blank(msg, 218)[0] = 'M';
    msg[3] = status;
    put(msg, 6, brands[brand].name);
    put(msg, 26, brands[brand].number);
    put(msg, 47, "12/28");
    put(msg, 52, "1");
    put(msg, 53, text);
    put(msg, 69, terminal_id);
    put(msg, 77, receipt_no);
    put(msg, 83, approval);
    put(msg, 89, "BETRAG");
    snprintf(amount, sizeof amount, "%06ld%02ld", cents / 100, cents % 100);
    put(msg, 109, amount);
    put(msg, 131, brands[brand].name);
    put(msg, 151, "12Kreditkarte");
    put(msg, 183, brands[brand].code);
    put(msg, 186, date_now);
    put(msg, 195, time_now);
    answer(msg);
}

static void payment(long cents)
{
    answer("V00A Karte einf}hren");
    next_receipt();
    record(DEBIT_SALE, 0, cents, "");
    debit_answer('0', cents);
    journal("KAUF B-K", receipt_no, cents);
}

/* A credit card sale or refund; the terminal gives the approval code unless the request has one. */
static void credit_sale(int kind, int brand, long cents, const char *approval)
{
    char code[7];
    next_receipt();
    if (!approval)
        snprintf(code, sizeof code, "%06ld", receipt_counter * 7919 % 1000000);
    record(kind, brand, cents, approval ? approval : code);
    credit_answer(kind == REFUND ? '8' : '2', brand, kind == REFUND ? "GUTSCHRIFT" : "KAUF", cents,
                  approval ? approval : code);
}

/* A DCC sale: a foreign Visa card pays in US dollars at the terminal's rate. */
static void dcc_payment(long cents)
{
    char msg[MSG_LEN + 1], text[32];
    long foreign = (cents * brands[VISA].rates[0].rate + 500000) / 1000000;
    blank(msg, 100);
    put(msg, 1, "V00KUSD");
    snprintf(text, sizeof text, "%010ld,%02ld", foreign / 100, foreign % 100);
    put(msg, 8, text);
    put(msg, 21, rate_text(brands[VISA].rates[0].rate, 9, text));
    put(msg, 37, brands[VISA].bank);
    put(msg, 69, brands[VISA].markup);
    strcat(msg, "I have been offered a choice of currencies and have chosen to pay in USD. "
                "The exchange rate includes the markup shown.");
    answer(msg);
    credit_sale(CREDIT_SALE, VISA, cents, NULL);
    journal("KAUF DCC", receipt_no, cents);
}

static void reversal(const char *receipt)
{
    for (int i = 0; i < trx_count && i < 256; i++) {
        struct trx *t = &trx[i];
        if (t->closed || t->kind == REFUND || strcmp(t->receipt, receipt))
            continue;
        if (t->reversed) {
            refuse("SCHON STORNIERT");
            return;
        }
        t->reversed = 1;
        strcpy(t->reversal, next_receipt());
        if (t->kind == DEBIT_SALE)
            debit_answer('S', t->amount);
        else
            credit_answer('9', t->brand, "STORNO", t->amount, t->approval);
        return;
    }
    refuse("BELEG UNBEKANNT");
}

/* Debit closing: count and total of the sales less the reversals, then a new record. */
static void debit_closing(void)
{
    char msg[MSG_LEN + 1], text[40], amount[32];
    long total = 0;
    int count = 0;
    for (int i = 0; i < trx_count && i < 256; i++)
        if (!trx[i].closed && trx[i].kind == DEBIT_SALE) {
            trx[i].closed = 1;
            if (!trx[i].reversed) {
                count++;
                total += trx[i].amount;
            }
        }
    p_msg(msg, 60, '2', next_receipt(), eur(total, 13, amount));
    snprintf(text, sizeof text, "Maestro         Tid %-13s", terminal_id);
    put(msg, 5, text);
    snprintf(text, sizeof text, "Anz.%3d", count);
    put(msg, 38, text);
    answer(msg);
}

/* Credit closing: T001, then a U012 for each brand used since the last credit closing. */
static void credit_closing(void)
{
    char msg[MSG_LEN + 1], text[40];
    int brand, used[2] = { 0, 0 }, number = 0;
    for (int i = 0; i < trx_count && i < 256; i++)
        if (!trx[i].closed && trx[i].kind != DEBIT_SALE)
            used[trx[i].brand] = 1;
    blank(msg, 93);
    put(msg, 1, "T001");
    put(msg, 6, terminal_id);
    put(msg, 16, "KASSENABSCHLUSS");
    snprintf(text, sizeof text, "%02d", used[0] + used[1]);
    put(msg, 32, text);
    put(msg, 34, "KAUF");
    put(msg, 54, "STORNO");
    put(msg, 74, "GUTSCHRIFT");
    answer(msg);
    for (brand = 0; brand < 2; brand++) {
        long sum[3] = { 0, 0, 0 }, total;
        int count[3] = { 0, 0, 0 };
        char first[7] = "", last[7] = "";
        if (!used[brand])
            continue;
        for (int i = 0; i < trx_count && i < 256; i++) {
            struct trx *t = &trx[i];
            if (t->closed || t->kind == DEBIT_SALE || t->brand != brand)
                continue;
            t->closed = 1;
            if (!first[0])
                strcpy(first, t->receipt);
            strcpy(last, t->reversed ? t->reversal : t->receipt);
            sum[t->kind == REFUND ? 2 : 0] += t->amount;
            count[t->kind == REFUND ? 2 : 0]++;
            if (t->reversed) {
                sum[1] += t->amount;
                count[1]++;
            }
        }
        total = sum[0] - sum[1] - sum[2];
        blank(msg, 128);
        snprintf(text, sizeof text, "U012 %02d", ++number);
        put(msg, 1, text);
        put(msg, 8, brands[brand].name);
        put(msg, 28, "Belege von - bis");
        put(msg, 64, first);
        put(msg, 70, last);
        snprintf(text, sizeof text, "%c%010ld", total < 0 ? '-' : '+', total < 0 ? -total : total);
        put(msg, 76, text);
        for (int k = 0; k < 3; k++) {
            snprintf(text, sizeof text, "%010ld%04d", sum[k], count[k]);
            put(msg, 87 + 14 * k, text);
        }
        answer(msg);
    }
}

/* DCC exchange rates: P status Q, then a V00Q0 header and one V00Q1 rate record per brand. */
static void exchange_rates(void)
{
    char msg[MSG_LEN + 1], text[40];
    p_msg(msg, 63, 'Q', next_receipt(), "KURSABFRAGE");
    put(msg, 62, "02");
    answer(msg);
    for (int b = 0; b < 2; b++) {
        blank(msg, 72);
        snprintf(text, sizeof text, "V00Q0%02d", b + 1);
        put(msg, 1, text);
        put(msg, 10, brands[b].name);
        put(msg, 25, date_now);
        put(msg, 33, brands[b].bank);
        put(msg, 65, brands[b].markup);
        put(msg, 71, "01");
        answer(msg);
        snprintf(msg, sizeof msg, "V00Q1%02d01", b + 1);
        for (int r = 0; r < 3; r++) {
            snprintf(text, sizeof text, "%-20s%s", brands[b].rates[r].text, brands[b].rates[r].code);
            strcat(msg, text);
            strcat(msg, rate_text(brands[b].rates[r].rate, 8, text));
        }
        answer(msg);
    }
}

/* Loyalty card: code 21 asks for the card number, 31 gives the card back (answer code 30). */
static void loyalty(const char *code)
{
    char msg[MSG_LEN + 1];
    if (!strcmp(code, "21")) {
        p_msg(msg, 79, 'T', receipt_no, "KUNDENKARTE");
        put(msg, 62, "219276001234567890");
    } else if (!strcmp(code, "31")) {
        p_msg(msg, 79, 'T', receipt_no, "KARTE ZUR]CK");
        put(msg, 62, "30");
    } else {
        refuse("FUNKTION UNBEK.");
        return;
    }
    answer(msg);
}

static void repeat_last(void)
{
    char msg[MSG_LEN + 1];
    if (!last_final[0]) {
        refuse("KEIN ERGEBNIS");
        return;
    }
    p_msg(msg, 63, 'W', receipt_no, "ERGEBNISABFRAGE");
    strcat(msg, last_final);
    answer(msg);
}

/* Answers a request as the terminal would. */
static void terminal(const char *req, int len)
{
    char buf[MSG_LEN + 1], code[7];
    time_t t = time(NULL);
    strftime(date_now, sizeof date_now, "%Y%m%d", localtime(&t));
    strftime(time_now, sizeof time_now, "%H%M%S", localtime(&t));

    if (!strncmp(req, "A11U", 4))
        payment(atol(field(req, len, 5, 8, buf)));
    else if (!strncmp(req, "A115", 4))
        debit_closing();
    else if (!strncmp(req, "A11S", 4))
        reversal(field(req, len, 52, 6, buf));
    else if (!strncmp(req, "A11Q", 4))
        exchange_rates();
    else if (!strncmp(req, "A11T", 4))
        loyalty(field(req, len, 21, 2, buf));
    else if (!strncmp(req, "A10W", 4))
        repeat_last();
    else if (!strncmp(req, "K110608", 7))
        credit_sale(REFUND, MASTERCARD, atol(field(req, len, 9, 8, buf)), NULL);
    else if (!strncmp(req, "K110605", 7))
        credit_sale(CREDIT_SALE, MASTERCARD, atol(field(req, len, 9, 8, buf)), field(req, len, 27, 6, code));
    else if (req[0] == 'E')
        dcc_payment(atol(field(req, len, 5, 8, buf)));
    else if (req[0] == 'R')
        credit_closing();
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
